' Two families, two places, two types of despesa and two dates, all written through the service.
Public Class Orcamento
    ''' <summary>
    ''' Field initializers run in the order declared, before the constructor body, so each family
    ''' exists before the users below join it, and Casa and Comida are set before NewTipo reads
    ''' them.
    ''' </summary>
    Public ReadOnly FamiliaA As String = NewFamily(), FamiliaB As String = NewFamily()
    ''' <summary>
    ''' Ana and Rui share FamiliaA and Bea alone is in FamiliaB; the family totals the tests expect
    ''' rest on this split.
    ''' </summary>
    Public ReadOnly Ana As String = NewUser(FamiliaA), Rui As String = NewUser(FamiliaA), Bea As String = NewUser(FamiliaB)
    Public ReadOnly Loja As Integer = NewLocal(), Mercado As Integer = NewLocal()
    Public ReadOnly Casa As String = Unique("casa"), Comida As String = Unique("comida")
    Public ReadOnly IdCasa As Integer = NewTipo(Casa), IdComida As Integer = NewTipo(Comida)
    ''' <summary>
    ''' The date one despesa is moved to; the others keep the date they get on creation, which the
    ''' tests take to be today.
    ''' </summary>
    Public ReadOnly MesPassado As Date = Today.AddMonths(-1)
    ''' <summary>
    ''' Kept so that a test asserts it, rather than the constructor.
    ''' </summary>
    Public ReadOnly Movida As Integer

    Public Sub New()
        ' FamiliaA's despesas are 10 (Comida, Loja, pago), 20 (Casa, Mercado, pendente) and 5
        ' (Casa, Loja, pendente), 35 in all; FamiliaB's is 100. The expected lists and totals
        ' below are built from these four rows.
        NewDespesa(Ana, Loja, IdComida, 10, "pago")
        NewDespesa(Ana, Mercado, IdCasa, 20, "pendente")
        NewDespesa(Rui, Loja, IdCasa, 5, "pendente")
        NewDespesa(Bea, Loja, IdComida, 100, "pago")
        ' Ana's 20 is found by its amount, as her only despesa of 20; Single throws if there are
        ' none or more than one.
        Dim id = CallService("despesas_utilizador", "name", Ana).Descendants("Table").Single(Function(r) r.Element("montante").Value = "20").Element("id_gastos").Value
        ' Moves that despesa to last month with the same place, type and amount and a new
        ' description, so the date filters can tell it apart from today's 10.
        Movida = Number("ALTERAR_DESPESAS", "pi_gastos", id, "pi_data", MesPassado, "pi_local_desp", Mercado, "pi_tipo_desp", IdCasa,
            "pi_username", Ana, "pi_montante", 20, "pi_desc", "renda")
        ' Receitas of 100 for FamiliaA and 50 for FamiliaB, the other side of saldo_disponivel.
        Assert.Equal(1, Number("Criar_receitas", "PI_MONTANTE", 100, "PI_DESCRICAO", "salario", "PI_FAMILIA", FamiliaA))
        Assert.Equal(1, Number("Criar_receitas", "PI_MONTANTE", 50, "PI_DESCRICAO", "salario", "PI_FAMILIA", FamiliaB))
    End Sub

    Shared Function NewLocal() As Integer
        Dim name = Unique("local")
        ' Each local gets a unique name so that its id can be found again among every local the
        ' database holds, including ones left from earlier runs.
        Assert.Equal(1, Number("CRIAR_LOCAL", "PI_NOME_LOCAL", name, "PI_MORADA", "Rua 3", "PI_CODIGO_POSTAL", "4000", "PI_COORDENADAS_GPS", "41,-8", "PI_DESCRICAO_LOCAL", "loja"))
        Return CInt(CallService("get_nome_local").Descendants("Table").Single(Function(r) r.Element("nome_local").Value = name).Element("id_local_despesa").Value)
    End Function

    Shared Function NewTipo(descricao As String) As Integer
        Assert.Equal(1, Number("CriarTipo_Despesas", "pi_descr", descricao))
        ' Found by description, which the callers make unique, for the same reason.
        Return CInt(CallService("get_Tipo").Descendants("Table").Single(Function(r) r.Element("descricao").Value = descricao).Element("id_tipo_despesa").Value)
    End Function

    Shared Function NewDespesa(user As String, local As Integer, tipo As Integer, montante As Integer, estado As String) As String
        Assert.Equal(1, Number("CRIAR_DESPESAS", "pi_local_desp", local, "pi_tipo_desp", tipo, "pi_montante", montante, "pi_username", user, "pi_desc", "compra", "pi_estado", estado))
        ' Returns the last id_gastos listed for the user, taken to be the one just created; for a
        ' brand new user it is the only one.
        Return CallService("despesas_utilizador", "name", user).Descendants("id_gastos").Last().Value
    End Function
End Class

''' <summary>
''' xUnit builds one Orcamento and hands it to every test of this class, so tests that add data use
''' new families, locals and tipos of their own and leave the totals below unchanged.
''' </summary>
Public Class DespesasTests
    Implements IClassFixture(Of Orcamento)
    Private ReadOnly O As Orcamento

    Public Sub New(orcamento As Orcamento)
        O = orcamento
    End Sub

    <Fact>
    Public Sub Filters_leave_out_other_users_places_and_types()
        ' Ana's two despesas are 10 and 20, with Rui's 5 and Bea's 100 left out; Loja keeps only
        ' her 10, as the 20 is at Mercado, and Casa keeps only the 20.
        Assert.Equal({"10", "20"}, Column("montante", "despesas_utilizador", "name", O.Ana))
        Assert.Equal({"10"}, Column("montante", "despesas_local", "username", O.Ana, "local", O.Loja))
        Assert.Equal({"20"}, Column("montante", "despesas_tipo", "username", O.Ana, "tipo", O.IdCasa))
    End Sub

    <Fact>
    Public Sub ALTERAR_DESPESAS_moves_a_despesa_to_the_date_despesas_data_filters_on()
        Assert.Equal(1, O.Movida)
        ' The 20 now dated last month appears only for that date, today's list keeps the 10, and
        ' the description read back is the new one.
        Assert.Equal({"20"}, Column("montante", "despesas_data", "username", O.Ana, "data", O.MesPassado))
        Assert.Equal({"10"}, Column("montante", "despesas_data", "username", O.Ana, "data", Today))
        Assert.Equal({"renda"}, Column("descricao", "despesas_data", "username", O.Ana, "data", O.MesPassado))
    End Sub

    <Fact>
    Public Sub despesas_familia_and_despesas_agenda_list_the_familys_own()
        ' FamiliaA covers Ana and Rui, so 10, 20 and 5 but not Bea's 100; of these, 20 and 5 are
        ' pendente.
        Assert.Equal({"10", "20", "5"}, Column("montante", "despesas_familia", "name", O.FamiliaA))
        Assert.Equal({"20", "5"}, Column("montante", "despesas_agenda", "name", O.FamiliaA, "estado", "pendente"))
    End Sub

    <Fact>
    Public Sub The_chart_totals_the_familys_despesas_by_type_and_month()
        ' Per type over all dates: Casa 20 + 5 = 25 and Comida 10, with Casa listed first.
        Assert.Equal({O.Casa, O.Comida}, Column("tipo", "despesas_familia_grafico", "name", O.FamiliaA))
        Assert.Equal({"25", "10"}, Column("total", "despesas_familia_grafico", "name", O.FamiliaA))
        ' With today as pi_data, the 20 moved to last month drops out, leaving Casa 5 and Comida
        ' 10.
        Assert.Equal({"5", "10"}, Column("total", "despesas_familia_grafico_data", "pi_Familia", O.FamiliaA, "pi_data", Today))
    End Sub

    <Fact>
    Public Sub saldo_disponivel_is_the_familys_receitas_less_its_despesas()
        ' Any user of a family gives that family's balance: for Rui, 100 - (10 + 20 + 5) = 65; for
        ' Bea, 50 - 100 = -50, so it can go below zero.
        Assert.Equal(100 - 35, Number("saldo_disponivel", "pi_username", O.Rui))
        Assert.Equal(50 - 100, Number("saldo_disponivel", "pi_username", O.Bea))
    End Sub

    <Fact>
    Public Sub ALTERAR_ESTADO_DESPESAS_sets_the_estado_the_agenda_lists()
        ' A family of its own, so that changing the estado leaves the fixture's pendente list
        ' alone.
        Dim familia = NewFamily()
        Dim id = Orcamento.NewDespesa(NewUser(familia), O.Loja, O.IdCasa, 7, "pendente")
        Assert.Equal(1, Number("ALTERAR_ESTADO_DESPESAS", "pi_gastos", id, "pi_estado", "pago"))
        ' After the change the despesa is listed under pago only.
        Assert.Equal({id}, Column("id_gastos", "despesas_agenda", "name", familia, "estado", "pago"))
        Assert.Empty(Column("id_gastos", "despesas_agenda", "name", familia, "estado", "pendente"))
        ' An id that no despesa has changes nothing and gives 0.
        Assert.Equal(0, Number("ALTERAR_ESTADO_DESPESAS", "pi_gastos", -1, "pi_estado", "pago"))
    End Sub

    <Fact>
    Public Sub ALTERAR_RECEITA_changes_what_get_receitas_lists()
        ' outra has no receitas until the change below moves this one to it.
        Dim familia = NewFamily(), outra = NewFamily()
        Assert.Equal(1, Number("Criar_receitas", "PI_MONTANTE", 30, "PI_DESCRICAO", "bonus", "PI_FAMILIA", familia))
        ' Single holds because the new family has exactly this one receita.
        Dim id = Column("id_receitas", "get_receitas", "familia", familia).Single()
        Assert.Equal(1, Number("ALTERAR_RECEITA", "PI_RECEITAS", id, "PI_DATA", O.MesPassado, "PI_MONTANTE", 75, "PI_DESCRICAO", "premio", "PI_FAMILIA", outra))
        Assert.Empty(Column("id_receitas", "get_receitas", "familia", familia))
        Assert.Equal({"75"}, Column("montante", "get_receitas", "familia", outra))
        ' Only the date part is compared, leaving out any time of day the service returns with it.
        Assert.Equal(O.MesPassado, Date.Parse(Column("data", "get_receitas", "familia", outra).Single()).Date)
        ' Id -1 names no receita, so nothing changes and the result is 0.
        Assert.Equal(0, Number("ALTERAR_RECEITA", "PI_RECEITAS", -1, "PI_DATA", Today, "PI_MONTANTE", 1, "PI_DESCRICAO", "", "PI_FAMILIA", outra))
    End Sub

    <Fact>
    Public Sub ALTERAR_LOCAL_and_Alterar_Tipo_Despesas_change_what_get_local_and_get_Tipo_list()
        ' A fresh local and tipo, so that the fixture's Loja, Mercado, Casa and Comida keep what
        ' the other tests expect.
        Dim local = Orcamento.NewLocal(), tipo = Orcamento.NewTipo(Unique("tipo")), nome = Unique("local")
        Assert.Equal(1, Number("ALTERAR_LOCAL", "PI_LOCAL_DESPESA", local, "PI_NOME_LOCAL", nome, "PI_MORADA", "Rua 4", "PI_CODIGO_POSTAL", "4100",
            "PI_COORDENADAS_GPS", "41,-8", "PI_DESCRICAO", "mercado"))
        Dim row = CallService("get_local").Descendants("Table").Single(Function(r) r.Element("id_local_despesa").Value = local)
        Assert.Equal({nome, "Rua 4", "mercado"}, {row.Element("nome_local").Value, row.Element("morada").Value, row.Element("descricao").Value})
        ' The local's new unique name serves as the tipo's new description, so the check below
        ' cannot match another row.
        Assert.Equal(1, Number("Alterar_Tipo_Despesas", "PI_TIPO_DESPESA", tipo, "PI_DESC_LOCAL", nome))
        Assert.Contains(CallService("get_Tipo").Descendants("Table"), Function(r) r.Element("id_tipo_despesa").Value = tipo AndAlso r.Element("descricao").Value = nome)
        ' -1 is no local, so nothing changes and the result is 0.
        Assert.Equal(0, Number("ALTERAR_LOCAL", "PI_LOCAL_DESPESA", -1, "PI_NOME_LOCAL", nome, "PI_MORADA", "", "PI_CODIGO_POSTAL", "", "PI_COORDENADAS_GPS", "", "PI_DESCRICAO", ""))
    End Sub
End Class
