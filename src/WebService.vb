Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Data.SqlClient
Imports System.Data
Imports System.Data.OracleClient
Imports System.Data.Sql
Imports System.Web.Caching

''' <summary>
''' Each web operation here works against one Oracle connection held in a field, built from the
''' connection string named "BD". Every method opens that connection, runs one command and closes it
''' in Finally. Because there is only the one field, nothing may open it while it is already open.
''' So methods that call lerdados do so before their own Open. Write operations return the count
''' from ExecuteNonQuery, or 0 on any exception; read operations return the first DataTable, or
''' Nothing after showing the error message.
''' </summary>
<System.Web.Services.WebService(Namespace:="http://tempuri.org/")> _
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class WebService
    Inherits System.Web.Services.WebService
    'connecao wan
    Dim conexao As New OracleConnection(System.Configuration.ConfigurationManager.ConnectionStrings("BD").ConnectionString)
   
    <WebMethod()> _
    Public Function HelloWorld() As String
        Return "Hello World"
    End Function


    ' funcao para ler dados de uma tabela.. ex select * from tabela;
    Public Function lerdados(sql As String) As DataTable

        ' lerdados has no WebMethod attribute, so it is not exposed as an operation; it serves
        ' only as a helper for other methods in this class. It runs the raw SQL text it is given
        ' and returns the first result table. Callers build that text themselves, so any quoting
        ' of values is their job.
        Dim da As New OracleDataAdapter()
        Dim comando As OracleCommand
        Dim ds As New DataSet()

        Try
            ' The connection must be closed on entry. If it is still open, Open throws and the
            ' catch below handles it.
            conexao.Open()
            comando = New OracleCommand(sql, conexao)
            da.SelectCommand = comando

            ' Fill reads every row into ds before returning. So the table stays usable after the
            ' connection is closed in Finally.
            da.Fill(ds)

            da.Dispose()
            comando.Dispose()

            ' Tables(0) is the only table the single SELECT produces. Returning inside Try still
            ' runs Finally, so the connection is closed after the table is taken.
            Return ds.Tables(0)

        Catch ex As Exception
            ' After the message is shown, the function ends without a Return, so it yields
            ' Nothing. Callers such as NOVO_UTILIZADOR then fail on tabela.Rows. Their own catch
            ' turns that into 0.
            MsgBox(ex.Message())

        Finally
            conexao.Close()
        End Try

    End Function

#Region "Utilizador da BD"

    ''' <summary>
    ''' NOVO_UTILIZADOR creates a user in two steps: a lookup of the username through lerdados, then
    ''' a call to P_NOVO_UTILIZADOR only when no row matched. A result of 0 covers three cases: the
    ''' username already exists, the procedure reported no rows, or something threw.
    ''' </summary>
    <WebMethod()> _
    Public Function NOVO_UTILIZADOR(ByVal PI_USERNAME As String, PI_NOME_FAMILIA As String, PI_NOME As String, PI_MORADA As String, PI_LOCALIDADE As String, PI_CODIGO_POSTAL As String, PI_TELEFONE As Int32, PI_EMAIL As String, PI_PERMISOES As String, PI_PASSWORD As String) As Int32
        Dim resultado As Integer
        Dim tabela As DataTable

        Try

            ' Replace doubles each single quote, so the username stays one string literal. For
            ' example, O'Neil is sent as 'O''Neil'. The comparison is exact, so "Ana" and "ana"
            ' count as different names if the column holds mixed case.
            tabela = lerdados("select username from utilizador_bda where username = '" + Replace(PI_USERNAME, "'", "''") + "'")
            If (tabela.Rows.Count = 0) Then 'verifica se o utilizador existe
                ' lerdados has already closed the connection in its Finally. That is why this
                ' second Open succeeds; reversing the order would make Open throw.
                conexao.Open()
                Dim comando As New OracleCommand()
                comando.Connection = conexao
                comando.CommandText = "P_NOVO_UTILIZADOR"
                comando.CommandType = CommandType.StoredProcedure

                'define os parametros da sp
                comando.Parameters.Add(New OracleParameter("PI_USERNAME", OracleType.LongVarChar)).Value = PI_USERNAME
                comando.Parameters.Add(New OracleParameter("PI_NOME_FAMILIA", OracleType.LongVarChar)).Value = PI_NOME_FAMILIA
                comando.Parameters.Add(New OracleParameter("PI_NOME", OracleType.LongVarChar)).Value = PI_NOME
                comando.Parameters.Add(New OracleParameter("PI_MORADA", OracleType.LongVarChar)).Value = PI_MORADA
                comando.Parameters.Add(New OracleParameter("PI_LOCALIDADE", OracleType.LongVarChar)).Value = PI_LOCALIDADE
                comando.Parameters.Add(New OracleParameter("PI_CODIGO_POSTAL", OracleType.LongVarChar)).Value = PI_CODIGO_POSTAL
                comando.Parameters.Add(New OracleParameter("PI_TELEFONE", OracleType.Number)).Value = PI_TELEFONE
                comando.Parameters.Add(New OracleParameter("PI_EMAIL", OracleType.LongVarChar)).Value = PI_EMAIL
                comando.Parameters.Add(New OracleParameter("PI_PERMISOES", OracleType.LongVarChar)).Value = PI_PERMISOES
                comando.Parameters.Add(New OracleParameter("PI_PASSWORD", OracleType.LongVarChar)).Value = PI_PASSWORD
                ' The value is whatever row count the provider reports for the procedure call. It
                ' goes back to the caller unchanged.
                resultado = comando.ExecuteNonQuery()
                Return resultado
            Else
                ' An existing username gives the same 0 as a failure, so a caller cannot tell
                ' "taken" from "error" by this value alone.
                Return 0
            End If
        Catch ex As Exception
            Return 0
        Finally
            ' Finally runs on every path, including the early Return 0 when the user exists. In
            ' that path the connection is already closed, and closing a closed connection does not
            ' throw.
            conexao.Close()
        End Try

    End Function
    ''' <summary>
    ''' ALTERAR_UTILIZADOR sends all ten fields to P_ALTERAR_UTILIZADOR without first checking that
    ''' the username exists. Whether a missing user is an error or a no-op depends on the procedure.
    ''' </summary>
    <WebMethod()> _
    Public Function ALTERAR_UTILIZADOR(ByVal PI_USERNAME As String, PI_NOME_FAMILIA As String, PI_NOME As String, PI_MORADA As String, PI_LOCALIDADE As String, PI_CODIGO_POSTAL As String, PI_TELEFONE As Int32, PI_EMAIL As String, PI_PERMISOES As String, PI_PASSWORD As String) As Int32

        Try

            conexao.Open()
            Dim comando As New OracleCommand()
            comando.Connection = conexao
            comando.CommandText = "P_ALTERAR_UTILIZADOR"
            comando.CommandType = CommandType.StoredProcedure

            'define os parametros da sp
            comando.Parameters.Add(New OracleParameter("PI_USERNAME", OracleType.LongVarChar)).Value = PI_USERNAME
            comando.Parameters.Add(New OracleParameter("PI_NOME_FAMILIA", OracleType.LongVarChar)).Value = PI_NOME_FAMILIA
            comando.Parameters.Add(New OracleParameter("PI_NOME", OracleType.LongVarChar)).Value = PI_NOME
            comando.Parameters.Add(New OracleParameter("PI_MORADA", OracleType.LongVarChar)).Value = PI_MORADA
            comando.Parameters.Add(New OracleParameter("PI_LOCALIDADE", OracleType.LongVarChar)).Value = PI_LOCALIDADE
            comando.Parameters.Add(New OracleParameter("PI_CODIGO_POSTAL", OracleType.LongVarChar)).Value = PI_CODIGO_POSTAL
            comando.Parameters.Add(New OracleParameter("PI_TELEFONE", OracleType.Number)).Value = PI_TELEFONE
            comando.Parameters.Add(New OracleParameter("PI_EMAIL", OracleType.LongVarChar)).Value = PI_EMAIL
            comando.Parameters.Add(New OracleParameter("PI_PERMISOES", OracleType.LongVarChar)).Value = PI_PERMISOES
            comando.Parameters.Add(New OracleParameter("PI_PASSWORD", OracleType.LongVarChar)).Value = PI_PASSWORD
            ' The reported count is returned as is. Any exception, including a failed Open,
            ' becomes 0 in the catch.
            Dim resultado As Integer = comando.ExecuteNonQuery()
            Return resultado

        Catch ex As Exception
            Return 0
        Finally
            conexao.Close()
        End Try

    End Function

    ''' <summary>
    ''' ALTERAR_Permissoes_UTILIZADOR changes only the permissions value for one username through
    ''' P_ALTERAR_PERM_UTILIZADOR. It returns the reported count, or 0 on error.
    ''' </summary>
    <WebMethod()> _
    Public Function ALTERAR_Permissoes_UTILIZADOR(ByVal PI_USERNAME As String, PI_PERMISOES As String) As Int32

        Try

            conexao.Open()
            Dim comando As New OracleCommand()
            comando.Connection = conexao
            comando.CommandText = "P_ALTERAR_PERM_UTILIZADOR"
            comando.CommandType = CommandType.StoredProcedure

            'define os parametros da sp
            comando.Parameters.Add(New OracleParameter("PI_USERNAME", OracleType.LongVarChar)).Value = PI_USERNAME
            comando.Parameters.Add(New OracleParameter("PI_PERMISOES", OracleType.LongVarChar)).Value = PI_PERMISOES
            Dim resultado As Integer = comando.ExecuteNonQuery()
            Return resultado

        Catch ex As Exception
            Return 0
        Finally
            conexao.Close()
        End Try

    End Function

    ' funcao para verificar username e pass
    <WebMethod()> _
    Public Function UTILIZADOR_EXISTE(ByVal name As String, ByVal pass As String) As Integer

        ' UTILIZADOR_EXISTE checks a username and password pair by calling P_CONFIRMA_UTILIZADOR.
        ' The procedure writes its verdict into the numeric output po_bool. The ds variable is
        ' never used.
        Dim comando As New OracleCommand()
        Dim ds As New DataSet()

        Try

            conexao.Open()
            comando.Connection = conexao
            comando.CommandText = "P_CONFIRMA_UTILIZADOR"
            comando.CommandType = CommandType.StoredProcedure

            comando.Parameters.Add(New OracleParameter("pi_username", OracleType.VarChar)).Value = name
            comando.Parameters.Add(New OracleParameter("pi_pass", OracleType.VarChar)).Value = pass
            ' po_bool has no input value; it is only filled by the procedure. It must be added
            ' before ExecuteNonQuery so the provider binds it.
            comando.Parameters.Add(New OracleParameter("po_bool", OracleType.Number)).Direction = ParameterDirection.Output
            comando.ExecuteNonQuery()
            ' The output is read only after the call has run. The Object-to-Integer conversion
            ' relies on late binding. If the procedure leaves po_bool null, the conversion throws
            ' and the catch takes over.
            Dim resultado As Integer = comando.Parameters("po_bool").Value

            Return resultado

        Catch ex As Exception
            ' After the message, the function ends without a Return, so the caller receives 0, the
            ' default for Integer. That is the same value as a procedure result of 0.
            MsgBox(ex.Message())

        Finally

            conexao.Close()

        End Try

    End Function
    ' verifica rediu permissao no login
    <WebMethod()> _
    Public Function UTILIZADOR_EXISTE_PERM(ByVal name As String, ByVal pass As String, ByVal pi_familia As String) As Integer

        ' UTILIZADOR_EXISTE_PERM works like UTILIZADOR_EXISTE but also passes the family name to
        ' P_CONFIRMA_UTILIZADOR_perm. The verdict therefore depends on the user, password and
        ' family together. On an exception it also ends up returning 0.
        Dim comando As New OracleCommand()
        Dim ds As New DataSet()

        Try

            conexao.Open()
            comando.Connection = conexao
            comando.CommandText = "P_CONFIRMA_UTILIZADOR_perm"
            comando.CommandType = CommandType.StoredProcedure

            comando.Parameters.Add(New OracleParameter("pi_username", OracleType.VarChar)).Value = name
            comando.Parameters.Add(New OracleParameter("pi_pass", OracleType.VarChar)).Value = pass
            comando.Parameters.Add(New OracleParameter("pi_familia", OracleType.VarChar)).Value = pi_familia
            comando.Parameters.Add(New OracleParameter("po_bool", OracleType.Number)).Direction = ParameterDirection.Output
            comando.ExecuteNonQuery()
            ' As in UTILIZADOR_EXISTE, a null po_bool makes this conversion throw, and the
            ' function then returns 0.
            Dim resultado As Integer = comando.Parameters("po_bool").Value

            Return resultado

        Catch ex As Exception
            MsgBox(ex.Message())

        Finally

            conexao.Close()

        End Try

    End Function

#End Region

#Region "Familia"

    ''' <summary>
    ''' CriarFamilia first looks up the family name with lerdados. It calls P_NOVA_FAMILIA only when
    ''' no row matched. The name already existing, the procedure reporting no rows and an exception
    ''' all give 0.
    ''' </summary>
    <WebMethod()> _
    Public Function CriarFamilia(PI_NOME_FAMILIA As String, PI_SEG_NOME As String, PI_PASSWORD As String, PI_NUM_MEMBROS As Integer) As Integer
        ' funcao para criar uma nova familia
        Dim resultado As Integer
        Dim tabela As DataTable
        Try
            ' Doubling single quotes keeps the family name inside its literal. For example,
            ' D'Ávila becomes 'D''Ávila'. If lerdados fails, tabela is Nothing; the next line then
            ' throws, and the outer catch returns 0.
            tabela = lerdados("select NOME_FAMILIA from FAMILIA where NOME_FAMILIA = '" + Replace(PI_NOME_FAMILIA, "'", "''") + "'")

            'se a os primeiros nomes forem diferentes
            If (tabela.Rows.Count = 0) Then 'verifica se a familia existe
                ' This Open comes after lerdados has closed the connection. Moving the lookup
                ' below it would make lerdados' own Open throw.
                conexao.Open()
                Dim comando As New OracleCommand()
                comando.Connection = conexao
                comando.CommandText = "P_NOVA_FAMILIA"
                comando.CommandType = CommandType.StoredProcedure

                'define os parametros da sp
                comando.Parameters.Add(New OracleParameter("PI_NOME_FAMILIA", OracleType.LongVarChar)).Value = PI_NOME_FAMILIA
                comando.Parameters.Add(New OracleParameter("PI_SEG_NOME", OracleType.LongVarChar)).Value = PI_SEG_NOME
                comando.Parameters.Add(New OracleParameter("PI_NUM_MEMBROS", OracleType.Number)).Value = PI_NUM_MEMBROS
                comando.Parameters.Add(New OracleParameter("PI_PASSWORD", OracleType.LongVarChar)).Value = PI_PASSWORD
                resultado = comando.ExecuteNonQuery()

                Return resultado
            Else
                ' An existing family name gives 0 without calling the procedure. Finally still
                ' closes the connection that lerdados already closed.
                Return 0
            End If
        Catch ex As Exception
            Return 0
        Finally
            conexao.Close()
        End Try


    End Function

    ''' <summary>
    ''' ALTERAR_FAMILIA sends the four family fields to P_ALTERAR_FAMILIA, keyed by PI_NOME_FAMILIA.
    ''' It returns the reported count, or 0 on any exception.
    ''' </summary>
    <WebMethod()> _
    Public Function ALTERAR_FAMILIA(PI_NOME_FAMILIA As String, PI_SEG_NOME As String, PI_PASSWORD As String, PI_NUM_MEMBROS As Integer) As Integer
        Try

            conexao.Open()
            Dim comando As New OracleCommand()
            comando.Connection = conexao
            comando.CommandText = "P_ALTERAR_FAMILIA"
            comando.CommandType = CommandType.StoredProcedure

            'define os parametros da sp
            comando.Parameters.Add(New OracleParameter("PI_NOME_FAMILIA", OracleType.LongVarChar)).Value = PI_NOME_FAMILIA
            comando.Parameters.Add(New OracleParameter("PI_SEG_NOME", OracleType.LongVarChar)).Value = PI_SEG_NOME
            comando.Parameters.Add(New OracleParameter("PI_NUM_MEMBROS", OracleType.Number)).Value = PI_NUM_MEMBROS
            comando.Parameters.Add(New OracleParameter("PI_PASSWORD", OracleType.LongVarChar)).Value = PI_PASSWORD
            Dim resultado As Integer = comando.ExecuteNonQuery()

            Return resultado
        Catch ex As Exception
            Return 0
        Finally
            conexao.Close()
        End Try


    End Function

    ' funcao para utilizador pode fazer login e que so depois dever poder entrar na app.

    <WebMethod()> _
    Public Function FAMILIA_EXISTE(ByVal pi_familia As String, ByVal pi_pass As String) As Integer

        ' FAMILIA_EXISTE checks a family name and password through P_CONFIRMA_FAMILIA. The verdict
        ' comes back in the po_bool output.
        Dim comando As New OracleCommand()
        Dim resultado As Integer

        Try

            conexao.Open()
            comando.Connection = conexao
            comando.CommandText = "P_CONFIRMA_FAMILIA"
            comando.CommandType = CommandType.StoredProcedure

            comando.Parameters.Add(New OracleParameter("pi_familia", OracleType.VarChar)).Value = pi_familia
            comando.Parameters.Add(New OracleParameter("pi_pass", OracleType.VarChar)).Value = pi_pass
            comando.Parameters.Add(New OracleParameter("po_bool", OracleType.Number)).Direction = ParameterDirection.Output
            comando.ExecuteNonQuery()
            ' This is read after ExecuteNonQuery. A null output makes the Integer conversion
            ' throw, and the catch handles it.
            resultado = comando.Parameters("po_bool").Value

            ' The command is disposed only on the success path. When an exception occurs, the
            ' catch skips this line.
            comando.Dispose()
            Return resultado

        Catch ex As Exception
            ' After the message, there is no Return, so the function yields 0. That is
            ' indistinguishable from a 0 written by the procedure.
            MsgBox(ex.Message())

        Finally

            conexao.Close()

        End Try

    End Function
#End Region

#Region "Receitas"
    ''' <summary>
    ''' Criar_receitas adds an income entry through P_NOVA_RECEITA with amount, description and
    ''' family. It passes no date or id; any such values come from the procedure. It returns the
    ''' reported count, or 0 on error.
    ''' </summary>
    <WebMethod()> _
    Public Function Criar_receitas(ByVal PI_MONTANTE As Integer, PI_DESCRICAO As String, PI_FAMILIA As String) As Integer

        Try

            conexao.Open()
            'cria um objecto SQLcommand 
            Dim comando As New OracleCommand()
            'define a ligacao do comando com
            comando.Connection = conexao
            'define o objecto comando para receber uma stored proc
            comando.CommandText = "P_NOVA_RECEITA"
            'define o tipo de objecto a executar na sp
            comando.CommandType = CommandType.StoredProcedure

            'define os parametros da sp
            comando.Parameters.Add(New OracleParameter("PI_MONTANTE", OracleType.LongVarChar)).Value = PI_MONTANTE
            comando.Parameters.Add(New OracleParameter("PI_DESCRICAO", OracleType.LongVarChar)).Value = PI_DESCRICAO
            comando.Parameters.Add(New OracleParameter("PI_FAMILIA", OracleType.LongVarChar)).Value = PI_FAMILIA
            'executa o comando associado a sp
            Dim resultado As Integer = comando.ExecuteNonQuery()

            Return resultado
        Catch ex As Exception
            Return 0
        Finally
            conexao.Close()

        End Try

    End Function
    ''' <summary>
    ''' ALTERAR_RECEITA updates one income entry identified by PI_RECEITAS. Unlike creation, it also
    ''' sends a date. It returns the reported count, or 0 on error.
    ''' </summary>
    <WebMethod()> _
    Public Function ALTERAR_RECEITA(ByVal PI_RECEITAS As Integer, PI_DATA As Date, PI_MONTANTE As Integer, PI_DESCRICAO As String, PI_FAMILIA As String) As Integer

        Try

            conexao.Open()
            'cria um objecto SQLcommand 
            Dim comando As New OracleCommand()
            'define a ligacao do comando com
            comando.Connection = conexao
            'define o objecto comando para receber uma stored proc
            comando.CommandText = "P_ALTERAR_RECEITA"
            'define o tipo de objecto a executar na sp
            comando.CommandType = CommandType.StoredProcedure

            'define os parametros da sp
            comando.Parameters.Add(New OracleParameter("PI_RECEITAS", OracleType.Number)).Value = PI_RECEITAS
            comando.Parameters.Add(New OracleParameter("PI_DATA", OracleType.DateTime)).Value = PI_DATA
            comando.Parameters.Add(New OracleParameter("PI_MONTANTE", OracleType.Number)).Value = PI_MONTANTE
            comando.Parameters.Add(New OracleParameter("PI_DESCRICAO", OracleType.LongVarChar)).Value = PI_DESCRICAO
            comando.Parameters.Add(New OracleParameter("PI_FAMILIA", OracleType.LongVarChar)).Value = PI_FAMILIA
            'executa o comando associado a sp
            Dim resultado As Integer = comando.ExecuteNonQuery()

            Return resultado
        Catch ex As Exception
            Return 0
        Finally
            conexao.Close()

        End Try

    End Function
    ''' <summary>
    ''' get_receitas returns the income rows for one family. proc_get_receitas opens a ref cursor
    ''' into p_o_cursor, and the adapter reads it into a table.
    ''' </summary>
    <WebMethod()> _
    Public Function get_receitas(ByVal familia As String) As DataTable
        Dim comando As New OracleCommand()
        Dim da As New OracleDataAdapter()
        Dim ds As New DataSet()

        Try

            conexao.Open()
            comando.Connection = conexao
            comando.CommandText = "proc_get_receitas"
            comando.CommandType = CommandType.StoredProcedure

            comando.Parameters.Add(New OracleParameter("p_i_Familia", OracleType.VarChar)).Value = familia
            ' A Cursor output parameter lets Fill read the rows the procedure opens. Without it,
            ' the adapter would get no result set and Tables(0) would not exist.
            comando.Parameters.Add(New OracleParameter("p_o_cursor", OracleType.Cursor)).Direction = ParameterDirection.Output
            ' This replaces the adapter created at declaration with one bound to this command as
            ' its SelectCommand. The first adapter is simply dropped.
            da = New OracleDataAdapter(comando)

            ' Fill reads the cursor into the first table of ds. On an empty result the table
            ' exists but has no rows.
            da.Fill(ds)

            da.Dispose()
            comando.Dispose()

            Return ds.Tables(0)

        Catch ex As Exception
            MsgBox(ex.Message())

        Finally

            conexao.Close()

        End Try

    End Function


#End Region

#Region "Despesas"

    ''' <summary>
    ''' CRIAR_DESPESAS records an expense through P_NOVA_Despesa. The place and type are passed as
    ''' numeric ids, along with the user, amount, description and a status text. It returns the
    ''' reported count, or 0 on error.
    ''' </summary>
    <WebMethod()> _
    Public Function CRIAR_DESPESAS(pi_local_desp As Integer, pi_tipo_desp As Integer, pi_montante As Integer, pi_username As String, pi_desc As String, pi_estado As String) As Integer

        Try

            conexao.Open()
            'cria um objecto SQLcommand 
            Dim comando As New OracleCommand()
            'define a ligacao do comando com
            comando.Connection = conexao
            'define o objecto comando para receber uma stored proc
            comando.CommandText = "P_NOVA_Despesa"
            'define o tipo de objecto a executar na sp
            comando.CommandType = CommandType.StoredProcedure

            'define os parametros da sp
            comando.Parameters.Add(New OracleParameter("pi_local_desp", OracleType.Number)).Value = pi_local_desp
            comando.Parameters.Add(New OracleParameter("pi_tipo_desp", OracleType.Number)).Value = pi_tipo_desp
            comando.Parameters.Add(New OracleParameter("pi_username", OracleType.LongVarChar)).Value = pi_username
            comando.Parameters.Add(New OracleParameter("pi_montante", OracleType.Number)).Value = pi_montante
            comando.Parameters.Add(New OracleParameter("pi_desc", OracleType.LongVarChar)).Value = pi_desc
            comando.Parameters.Add(New OracleParameter("pi_estado", OracleType.LongVarChar)).Value = pi_estado
            'executa o comando associado a sp
            Dim resultado As Integer = comando.ExecuteNonQuery()

            Return resultado
        Catch ex As Exception
            Return 0
        Finally
            conexao.Close()

        End Try

    End Function
    ''' <summary>
    ''' ALTERAR_DESPESAS rewrites one expense, identified by pi_gastos, including its date, place,
    ''' type, user, amount and description. The status is changed separately, by
    ''' ALTERAR_ESTADO_DESPESAS.
    ''' </summary>
    <WebMethod()> _
    Public Function ALTERAR_DESPESAS(pi_gastos As Integer, pi_data As Date, pi_local_desp As Integer, pi_tipo_desp As Integer, pi_username As String, pi_montante As Integer, pi_desc As String) As Integer

        Try

            conexao.Open()
            'cria um objecto SQLcommand 
            Dim comando As New OracleCommand()
            'define a ligacao do comando com
            comando.Connection = conexao
            'define o objecto comando para receber uma stored proc
            comando.CommandText = "P_ALTERAR_Despesa"
            'define o tipo de objecto a executar na sp
            comando.CommandType = CommandType.StoredProcedure

            'define os parametros da sp
            comando.Parameters.Add(New OracleParameter("pi_gastos", OracleType.Number)).Value = pi_gastos
            comando.Parameters.Add(New OracleParameter("pi_data", OracleType.DateTime)).Value = pi_data
            comando.Parameters.Add(New OracleParameter("pi_local_desp", OracleType.Number)).Value = pi_local_desp
            comando.Parameters.Add(New OracleParameter("pi_tipo_desp", OracleType.Number)).Value = pi_tipo_desp
            comando.Parameters.Add(New OracleParameter("pi_username", OracleType.LongVarChar)).Value = pi_username
            comando.Parameters.Add(New OracleParameter("pi_montante", OracleType.Number)).Value = pi_montante
            comando.Parameters.Add(New OracleParameter("pi_desc", OracleType.LongVarChar)).Value = pi_desc

            'executa o comando associado a sp
            Dim resultado As Integer = comando.ExecuteNonQuery()

            Return resultado
        Catch ex As Exception
            Return 0
        Finally
            conexao.Close()

        End Try

    End Function
    ''' <summary>
    ''' ALTERAR_ESTADO_DESPESAS changes only the status text of the expense pi_gastos. It returns
    ''' the reported count, or 0 on error.
    ''' </summary>
    <WebMethod()> _
    Public Function ALTERAR_ESTADO_DESPESAS(pi_gastos As Integer, pi_estado As String) As Integer

        Try

            conexao.Open()
            'cria um objecto SQLcommand 
            Dim comando As New OracleCommand()
            'define a ligacao do comando com
            comando.Connection = conexao
            'define o objecto comando para receber uma stored proc
            comando.CommandText = "P_ALTERAR_estado_Despesa"
            'define o tipo de objecto a executar na sp
            comando.CommandType = CommandType.StoredProcedure

            'define os parametros da sp
            comando.Parameters.Add(New OracleParameter("pi_gastos", OracleType.Number)).Value = pi_gastos
            comando.Parameters.Add(New OracleParameter("pi_estado", OracleType.LongVarChar)).Value = pi_estado
            'executa o comando associado a sp
            Dim resultado As Integer = comando.ExecuteNonQuery()

            Return resultado
        Catch ex As Exception
            Return 0
        Finally
            conexao.Close()

        End Try

    End Function

    ''' <summary>
    ''' despesas_familia returns a family's expenses from the ref cursor of proc_refcursor_despesas.
    ''' On error it returns Nothing after showing the message.
    ''' </summary>
    <WebMethod()> _
    Public Function despesas_familia(ByVal name As String) As DataTable
        Dim comando As New OracleCommand()
        Dim da As New OracleDataAdapter()
        Dim ds As New DataSet()

        Try
            conexao.Open()
            comando.Connection = conexao
            comando.CommandText = "proc_refcursor_despesas"
            comando.CommandType = CommandType.StoredProcedure


            comando.Parameters.Add(New OracleParameter("pi_Familia", OracleType.VarChar)).Value = name
            comando.Parameters.Add(New OracleParameter("p_o_cursor", OracleType.Cursor)).Direction = ParameterDirection.Output
            da = New OracleDataAdapter(comando)

            da.Fill(ds)

            da.Dispose()
            comando.Dispose()

            Return ds.Tables(0)

        Catch ex As Exception
            MsgBox(ex.Message())

        Finally

            conexao.Close()

        End Try
    End Function

    ''' <summary>
    ''' despesas_familia_grafico calls proc_Grafico_despesas with only the family name and a cursor.
    ''' It returns the rows the procedure selects for that family.
    ''' </summary>
    <WebMethod()> _
    Public Function despesas_familia_grafico(ByVal name As String) As DataTable
        Dim comando As New OracleCommand()
        Dim da As New OracleDataAdapter()
        Dim ds As New DataSet()

        Try
            conexao.Open()
            comando.Connection = conexao
            comando.CommandText = "proc_Grafico_despesas"
            comando.CommandType = CommandType.StoredProcedure


            comando.Parameters.Add(New OracleParameter("pi_Familia", OracleType.VarChar)).Value = name
            comando.Parameters.Add(New OracleParameter("p_o_cursor", OracleType.Cursor)).Direction = ParameterDirection.Output
            da = New OracleDataAdapter(comando)

            da.Fill(ds)

            da.Dispose()
            comando.Dispose()

            Return ds.Tables(0)

        Catch ex As Exception
            MsgBox(ex.Message())

        Finally

            conexao.Close()

        End Try
    End Function

    ''' <summary>
    ''' despesas_familia_grafico_data calls the same proc_Grafico_despesas but adds pi_data. The
    ''' call succeeds only if the database accepts that extra argument for that procedure name;
    ''' otherwise the catch shows the error and Nothing is returned.
    ''' </summary>
    <WebMethod()> _
    Public Function despesas_familia_grafico_data(ByVal pi_Familia As String, ByVal pi_data As Date) As DataTable
        Dim comando As New OracleCommand()
        Dim da As New OracleDataAdapter()
        Dim ds As New DataSet()

        Try
            conexao.Open()
            comando.Connection = conexao
            comando.CommandText = "proc_Grafico_despesas"
            comando.CommandType = CommandType.StoredProcedure


            comando.Parameters.Add(New OracleParameter("pi_Familia", OracleType.VarChar)).Value = pi_Familia
            comando.Parameters.Add(New OracleParameter("pi_data", OracleType.DateTime)).Value = pi_data
            comando.Parameters.Add(New OracleParameter("p_o_cursor", OracleType.Cursor)).Direction = ParameterDirection.Output
            da = New OracleDataAdapter(comando)

            da.Fill(ds)

            da.Dispose()
            comando.Dispose()

            Return ds.Tables(0)

        Catch ex As Exception
            MsgBox(ex.Message())

        Finally

            conexao.Close()

        End Try
    End Function

#Region "Filtro despesas"

    ''' <summary>
    ''' despesas_utilizador returns one user's expenses from proc_despesas_utilizador. It follows
    ''' the same cursor-and-adapter steps as the family reads.
    ''' </summary>
    <WebMethod()> _
    Public Function despesas_utilizador(ByVal name As String) As DataTable
        Dim comando As New OracleCommand()
        Dim da As New OracleDataAdapter()
        Dim ds As New DataSet()

        Try
            conexao.Open()
            comando.Connection = conexao
            comando.CommandText = "proc_despesas_utilizador"
            comando.CommandType = CommandType.StoredProcedure


            comando.Parameters.Add(New OracleParameter("p_i_username", OracleType.VarChar)).Value = name
            comando.Parameters.Add(New OracleParameter("p_o_cursor", OracleType.Cursor)).Direction = ParameterDirection.Output
            da = New OracleDataAdapter(comando)

            da.Fill(ds)

            da.Dispose()
            comando.Dispose()

            Return ds.Tables(0)

        Catch ex As Exception
            MsgBox(ex.Message())

        Finally

            conexao.Close()

        End Try
    End Function

    ''' <summary>
    ''' despesas_local narrows one user's expenses to a numeric place id through
    ''' proc_despesas_local. It returns the cursor rows, or Nothing on error.
    ''' </summary>
    <WebMethod()> _
    Public Function despesas_local(ByVal username As String, ByVal local As Integer) As DataTable
        Dim comando As New OracleCommand()
        Dim da As New OracleDataAdapter()
        Dim ds As New DataSet()

        Try
            conexao.Open()
            comando.Connection = conexao
            comando.CommandText = "proc_despesas_local"
            comando.CommandType = CommandType.StoredProcedure


            comando.Parameters.Add(New OracleParameter("p_i_username", OracleType.VarChar)).Value = username
            comando.Parameters.Add(New OracleParameter("pi_local", OracleType.Number)).Value = local
            comando.Parameters.Add(New OracleParameter("p_o_cursor", OracleType.Cursor)).Direction = ParameterDirection.Output
            da = New OracleDataAdapter(comando)

            da.Fill(ds)

            da.Dispose()
            comando.Dispose()

            Return ds.Tables(0)

        Catch ex As Exception
            MsgBox(ex.Message())

        Finally

            conexao.Close()

        End Try
    End Function
    ''' <summary>
    ''' despesas_data narrows one user's expenses by a date through proc_despesas_data. Parameters
    ''' are matched by name, so the names used here must match the procedure's declared arguments.
    ''' </summary>
    <WebMethod()> _
    Public Function despesas_data(ByVal username As String, ByVal data As Date) As DataTable
        Dim comando As New OracleCommand()
        Dim da As New OracleDataAdapter()
        Dim ds As New DataSet()

        Try
            conexao.Open()
            comando.Connection = conexao
            comando.CommandText = "proc_despesas_data"
            comando.CommandType = CommandType.StoredProcedure


            comando.Parameters.Add(New OracleParameter("p_i_username", OracleType.VarChar)).Value = username
            ' The date is passed under the name pi_local with a DateTime type. Renaming it here
            ' requires the same change in proc_despesas_data.
            comando.Parameters.Add(New OracleParameter("pi_local", OracleType.DateTime)).Value = data
            comando.Parameters.Add(New OracleParameter("p_o_cursor", OracleType.Cursor)).Direction = ParameterDirection.Output
            da = New OracleDataAdapter(comando)

            da.Fill(ds)

            da.Dispose()
            comando.Dispose()

            Return ds.Tables(0)

        Catch ex As Exception
            MsgBox(ex.Message())

        Finally

            conexao.Close()

        End Try
    End Function
    ''' <summary>
    ''' despesas_tipo narrows one user's expenses to a numeric type id. The id is passed as pi_var
    ''' to proc_despesas_tipo.
    ''' </summary>
    <WebMethod()> _
    Public Function despesas_tipo(ByVal username As String, ByVal tipo As Integer) As DataTable
        Dim comando As New OracleCommand()
        Dim da As New OracleDataAdapter()
        Dim ds As New DataSet()

        Try
            conexao.Open()
            comando.Connection = conexao
            comando.CommandText = "proc_despesas_tipo"
            comando.CommandType = CommandType.StoredProcedure


            comando.Parameters.Add(New OracleParameter("p_i_username", OracleType.VarChar)).Value = username
            comando.Parameters.Add(New OracleParameter("pi_var", OracleType.Number)).Value = tipo
            comando.Parameters.Add(New OracleParameter("p_o_cursor", OracleType.Cursor)).Direction = ParameterDirection.Output
            da = New OracleDataAdapter(comando)

            da.Fill(ds)

            da.Dispose()
            comando.Dispose()

            Return ds.Tables(0)

        Catch ex As Exception
            MsgBox(ex.Message())

        Finally

            conexao.Close()

        End Try
    End Function
#End Region
#Region "Local"
    ''' <summary>
    ''' CRIAR_LOCAL adds a place through P_NOVO_LOCAL_DESPESA. It passes the name, address, postal
    ''' code, GPS coordinates as plain text, and a description. It returns the reported count, or 0
    ''' on error.
    ''' </summary>
    <WebMethod()> _
    Public Function CRIAR_LOCAL(ByVal PI_NOME_LOCAL As String, PI_MORADA As String, PI_CODIGO_POSTAL As String, PI_COORDENADAS_GPS As String, PI_DESCRICAO_LOCAL As String) As Integer

        Try

            conexao.Open()
            'cria um objecto SQLcommand 
            Dim comando As New OracleCommand()
            'define a ligacao do comando com
            comando.Connection = conexao
            'define o objecto comando para receber uma stored proc
            comando.CommandText = "P_NOVO_LOCAL_DESPESA"
            'define o tipo de objecto a executar na sp
            comando.CommandType = CommandType.StoredProcedure

            'define os parametros da sp
            comando.Parameters.Add(New OracleParameter("PI_NOME_LOCAL", OracleType.LongVarChar)).Value = PI_NOME_LOCAL
            comando.Parameters.Add(New OracleParameter("PI_MORADA", OracleType.LongVarChar)).Value = PI_MORADA
            comando.Parameters.Add(New OracleParameter("PI_CODIGO_POSTAL", OracleType.LongVarChar)).Value = PI_CODIGO_POSTAL
            comando.Parameters.Add(New OracleParameter("PI_COORDENADAS_GPS", OracleType.LongVarChar)).Value = PI_COORDENADAS_GPS
            comando.Parameters.Add(New OracleParameter("PI_DESCRICAO_LOCAL", OracleType.LongVarChar)).Value = PI_DESCRICAO_LOCAL
            'executa o comando associado a sp
            Dim resultado As Integer = comando.ExecuteNonQuery()

            Return resultado
        Catch ex As Exception
            Return 0
        Finally
            conexao.Close()

        End Try

    End Function
    ''' <summary>
    ''' ALTERAR_LOCAL updates the place identified by PI_LOCAL_DESPESA with the same text fields as
    ''' creation. It returns the reported count, or 0 on error.
    ''' </summary>
    <WebMethod()> _
    Public Function ALTERAR_LOCAL(PI_LOCAL_DESPESA As Integer, ByVal PI_NOME_LOCAL As String, PI_MORADA As String, PI_CODIGO_POSTAL As String, PI_COORDENADAS_GPS As String, PI_DESCRICAO As String) As Integer

        Try

            conexao.Open()
            'cria um objecto SQLcommand 
            Dim comando As New OracleCommand()
            'define a ligacao do comando com
            comando.Connection = conexao
            'define o objecto comando para receber uma stored proc
            comando.CommandText = "P_ALTERAR_LOCAL_DESPESA"
            'define o tipo de objecto a executar na sp
            comando.CommandType = CommandType.StoredProcedure

            'define os parametros da sp
            comando.Parameters.Add(New OracleParameter("PI_LOCAL_DESPESA", OracleType.Number)).Value = PI_LOCAL_DESPESA
            comando.Parameters.Add(New OracleParameter("PI_NOME_LOCAL", OracleType.LongVarChar)).Value = PI_NOME_LOCAL
            comando.Parameters.Add(New OracleParameter("PI_MORADA", OracleType.LongVarChar)).Value = PI_MORADA
            comando.Parameters.Add(New OracleParameter("PI_CODIGO_POSTAL", OracleType.LongVarChar)).Value = PI_CODIGO_POSTAL
            comando.Parameters.Add(New OracleParameter("PI_COORDENADAS_GPS", OracleType.LongVarChar)).Value = PI_COORDENADAS_GPS
            comando.Parameters.Add(New OracleParameter("PI_DESCRICAO", OracleType.LongVarChar)).Value = PI_DESCRICAO
            'executa o comando associado a sp
            Dim resultado As Integer = comando.ExecuteNonQuery()

            Return resultado
        Catch ex As Exception
            Return 0
        Finally
            conexao.Close()

        End Try

    End Function
    ''' <summary>
    ''' get_nome_local takes no input; proc_get_local_nome only fills the output cursor. It returns
    ''' whatever rows that cursor holds.
    ''' </summary>
    <WebMethod()> _
    Public Function get_nome_local() As DataTable
        Dim comando As New OracleCommand()
        Dim da As New OracleDataAdapter()
        Dim ds As New DataSet()

        Try
            conexao.Open()
            comando.Connection = conexao
            comando.CommandText = "proc_get_local_nome"
            comando.CommandType = CommandType.StoredProcedure


            comando.Parameters.Add(New OracleParameter("p_o_cursor", OracleType.Cursor)).Direction = ParameterDirection.Output
            da = New OracleDataAdapter(comando)

            da.Fill(ds)

            da.Dispose()
            comando.Dispose()

            Return ds.Tables(0)

        Catch ex As Exception
            MsgBox(ex.Message())

        Finally

            conexao.Close()

        End Try
    End Function
    ''' <summary>
    ''' get_local is shaped like get_nome_local but reads from proc_get_local. The two differ only
    ''' in which procedure supplies the rows.
    ''' </summary>
    <WebMethod()> _
    Public Function get_local() As DataTable
        Dim comando As New OracleCommand()
        Dim da As New OracleDataAdapter()
        Dim ds As New DataSet()

        Try
            conexao.Open()
            comando.Connection = conexao
            comando.CommandText = "proc_get_local"
            comando.CommandType = CommandType.StoredProcedure


            comando.Parameters.Add(New OracleParameter("p_o_cursor", OracleType.Cursor)).Direction = ParameterDirection.Output
            da = New OracleDataAdapter(comando)

            da.Fill(ds)

            da.Dispose()
            comando.Dispose()

            Return ds.Tables(0)

        Catch ex As Exception
            MsgBox(ex.Message())

        Finally

            conexao.Close()

        End Try
    End Function
#End Region

#Region "TipoDespesas"
    ''' <summary>
    ''' CriarTipo_Despesas adds an expense type from its description text through
    ''' P_NOVO_TIPO_DESPESA. It returns the reported count, or 0 on error.
    ''' </summary>
    <WebMethod()> _
    Public Function CriarTipo_Despesas(ByVal pi_descr As String) As Integer

        Try

            conexao.Open()
            'cria um objecto SQLcommand 
            Dim comando As New OracleCommand()
            'define a ligacao do comando com
            comando.Connection = conexao
            'define o objecto comando para receber uma stored proc
            comando.CommandText = "P_NOVO_TIPO_DESPESA"
            'define o tipo de objecto a executar na sp
            comando.CommandType = CommandType.StoredProcedure

            'define os parametros da sp
            comando.Parameters.Add(New OracleParameter("pi_descr", OracleType.LongVarChar)).Value = pi_descr
            'executa o comando associado a sp
            Dim resultado As Integer = comando.ExecuteNonQuery()

            Return resultado
        Catch ex As Exception
            Return 0
        Finally
            conexao.Close()

        End Try
    End Function


    ''' <summary>
    ''' Alterar_Tipo_Despesas renames the expense type PI_TIPO_DESPESA. The new text is passed as
    ''' PI_DESC_LOCAL to P_ALTERAR_TIPO_DESPESA.
    ''' </summary>
    <WebMethod()> _
    Public Function Alterar_Tipo_Despesas(ByVal PI_TIPO_DESPESA As Integer, ByVal PI_DESC_LOCAL As String) As Integer

        Try

            conexao.Open()
            'cria um objecto SQLcommand 
            Dim comando As New OracleCommand()
            'define a ligacao do comando com
            comando.Connection = conexao
            'define o objecto comando para receber uma stored proc
            comando.CommandText = "P_ALTERAR_TIPO_DESPESA"
            'define o tipo de objecto a executar na sp
            comando.CommandType = CommandType.StoredProcedure

            'define os parametros da sp
            comando.Parameters.Add(New OracleParameter("PI_TIPO_DESPESA", OracleType.Number)).Value = PI_TIPO_DESPESA
            comando.Parameters.Add(New OracleParameter("PI_DESC_LOCAL", OracleType.LongVarChar)).Value = PI_DESC_LOCAL
            'executa o comando associado a sp
            Dim resultado As Integer = comando.ExecuteNonQuery()

            Return resultado
        Catch ex As Exception
            Return 0
        Finally
            conexao.Close()

        End Try
    End Function

    ''' <summary>
    ''' get_Tipo returns all rows from the cursor of proc_get_tipo; it takes no input.
    ''' </summary>
    <WebMethod()> _
    Public Function get_Tipo() As DataTable
        Dim comando As New OracleCommand()
        Dim da As New OracleDataAdapter()
        Dim ds As New DataSet()

        Try
            conexao.Open()
            comando.Connection = conexao
            comando.CommandText = "proc_get_tipo"
            comando.CommandType = CommandType.StoredProcedure


            comando.Parameters.Add(New OracleParameter("p_o_cursor", OracleType.Cursor)).Direction = ParameterDirection.Output
            da = New OracleDataAdapter(comando)

            da.Fill(ds)

            da.Dispose()
            comando.Dispose()

            Return ds.Tables(0)

        Catch ex As Exception
            MsgBox(ex.Message())

        Finally

            conexao.Close()

        End Try
    End Function
#End Region
    ''' <summary>
    ''' saldo_disponivel calls the database function F_SALDO_DISPONIVEL as a stored procedure. It
    ''' returns that function's result for one username.
    ''' </summary>
    <WebMethod()> _
    Public Function saldo_disponivel(pi_username As String) As Integer

        Dim comando As New OracleCommand()

        Try

            conexao.Open()
            comando.Connection = conexao
            comando.CommandText = "F_SALDO_DISPONIVEL"
            comando.CommandType = CommandType.StoredProcedure

            comando.Parameters.Add(New OracleParameter("pi_username", OracleType.VarChar)).Value = pi_username
            ' A ReturnValue parameter receives the result of a database function, not an OUT
            ' argument. The name v_total is only the key used to read it back.
            comando.Parameters.Add(New OracleParameter("v_total", OracleType.Number)).Direction = ParameterDirection.ReturnValue
            comando.ExecuteNonQuery()
            ' The numeric result becomes an Integer through late-bound conversion, which rounds
            ' instead of truncating. For example, 12.7 becomes 13 and 12.5 becomes 12, because
            ' ties round to even. A null result throws, and the catch then returns 0.
            Dim resultado As Integer = comando.Parameters("v_total").Value

            ' Dispose is reached only on success. On error, the catch shows the message and the
            ' function returns 0, the Integer default.
            comando.Dispose()
            Return resultado

        Catch ex As Exception
            MsgBox(ex.Message())

        Finally

            conexao.Close()

        End Try

    End Function
    ''' <summary>
    ''' get_familia reads the family name for a username from the database function F_GET_FAMILIA
    ''' through a ReturnValue parameter.
    ''' </summary>
    <WebMethod()> _
    Public Function get_familia(pi_username As String) As String

        Dim comando As New OracleCommand()

        Try

            conexao.Open()
            comando.Connection = conexao
            comando.CommandText = "F_GET_FAMILIA"
            comando.CommandType = CommandType.StoredProcedure

            comando.Parameters.Add(New OracleParameter("pi_username", OracleType.VarChar)).Value = pi_username
            ' Size 100 sets how many characters the return buffer for the name can hold. A text
            ' return value needs a size because, unlike Number, it has no fixed width.
            comando.Parameters.Add(New OracleParameter("v_nome", OracleType.VarChar, 100)).Direction = ParameterDirection.ReturnValue
            comando.ExecuteNonQuery()
            ' The value is converted to String late-bound. If the function returns null, that
            ' conversion throws, and after the message the caller receives Nothing.
            Dim resultado As String = comando.Parameters("v_nome").Value

            comando.Dispose()
            Return resultado

        Catch ex As Exception
            MsgBox(ex.Message())

        Finally

            conexao.Close()

        End Try

    End Function
    ''' <summary>
    ''' get_Utilizador returns the rows proc_get_Utilizador puts in its cursor for one family name.
    ''' </summary>
    <WebMethod()> _
    Public Function get_Utilizador(ByVal p_i_Familia As String) As DataTable
        Dim comando As New OracleCommand()
        Dim da As New OracleDataAdapter()
        Dim ds As New DataSet()

        Try
            conexao.Open()
            comando.Connection = conexao
            comando.CommandText = "proc_get_Utilizador"
            comando.CommandType = CommandType.StoredProcedure

            comando.Parameters.Add(New OracleParameter("p_i_Familia", OracleType.VarChar)).Value = p_i_Familia
            comando.Parameters.Add(New OracleParameter("p_o_cursor", OracleType.Cursor)).Direction = ParameterDirection.Output
            da = New OracleDataAdapter(comando)

            da.Fill(ds)

            da.Dispose()
            comando.Dispose()

            Return ds.Tables(0)

        Catch ex As Exception
            MsgBox(ex.Message())

        Finally

            conexao.Close()

        End Try
    End Function

    ''' <summary>
    ''' get_Dados_Utilizador returns the cursor rows of proc_get_Dados_Utilizador for one user
    ''' identifier.
    ''' </summary>
    <WebMethod()> _
    Public Function get_Dados_Utilizador(ByVal p_i_Utilizador As String) As DataTable
        Dim comando As New OracleCommand()
        Dim da As New OracleDataAdapter()
        Dim ds As New DataSet()

        Try
            conexao.Open()
            comando.Connection = conexao
            comando.CommandText = "proc_get_Dados_Utilizador"
            comando.CommandType = CommandType.StoredProcedure

            comando.Parameters.Add(New OracleParameter("p_i_Utilizador", OracleType.VarChar)).Value = p_i_Utilizador
            comando.Parameters.Add(New OracleParameter("p_o_cursor", OracleType.Cursor)).Direction = ParameterDirection.Output
            da = New OracleDataAdapter(comando)

            da.Fill(ds)

            da.Dispose()
            comando.Dispose()

            Return ds.Tables(0)

        Catch ex As Exception
            MsgBox(ex.Message())

        Finally

            conexao.Close()

        End Try
    End Function

    ''' <summary>
    ''' Nome_Familia_Existe counts the family rows whose name matches exactly. Fill returns the
    ''' number of rows it added, so the result is 0 when the name is free and 1 or more when it is
    ''' taken.
    ''' </summary>
    <WebMethod()> _
    Public Function Nome_Familia_Existe(ByVal nome As String) As Integer
        Try
            Dim resultado As Integer
            Dim cmdSQL As String
            conexao.Open() 'liga à BD
            ' Doubling quotes keeps the name in one literal. For example, D'Ávila becomes
            ' 'D''Ávila'.
            cmdSQL = "select  familia.nome_familia from familia where  familia.nome_familia ='" + Replace(nome, "'", "''") + "'"
            Dim comando As New OracleCommand(cmdSQL, conexao)
            'executa o comando 
            resultado = New OracleDataAdapter(comando).Fill(New DataSet())
            ' For example, a name stored once gives 1 and an unknown name gives 0. The catch
            ' returns 2, so a caller can tell an error apart from both outcomes.
            Return resultado
        Catch ex As Exception
            'devolve 2 para o C# validar a excapçao
            Return 2
        Finally
            conexao.Close() 'desliga da BD
        End Try
    End Function

    ''' <summary>
    ''' despesas_agenda returns a family's expenses filtered by a status text. It passes pi_Familia
    ''' and pi_estado to P_DESPESAS_AGENDA and reads the cursor.
    ''' </summary>
    <WebMethod()> _
    Public Function despesas_agenda(ByVal name As String, ByVal estado As String) As DataTable
        Dim comando As New OracleCommand()
        Dim da As New OracleDataAdapter()
        Dim ds As New DataSet()

        Try
            conexao.Open()
            comando.Connection = conexao
            comando.CommandText = "P_DESPESAS_AGENDA"
            comando.CommandType = CommandType.StoredProcedure


            comando.Parameters.Add(New OracleParameter("pi_Familia", OracleType.VarChar)).Value = name
            comando.Parameters.Add(New OracleParameter("pi_estado", OracleType.VarChar)).Value = estado
            comando.Parameters.Add(New OracleParameter("p_o_cursor", OracleType.Cursor)).Direction = ParameterDirection.Output
            da = New OracleDataAdapter(comando)

            da.Fill(ds)

            da.Dispose()
            comando.Dispose()

            Return ds.Tables(0)

        Catch ex As Exception
            MsgBox(ex.Message())

        Finally

            conexao.Close()

        End Try
    End Function


#End Region


#Region "Contactos"

    ''' <summary>
    ''' ApagarContacto deletes the contacts row for one id. The id travels as the bind variable
    ''' :idcontacto, not as literal text. It returns the deleted row count: 0 when no row matched or
    ''' something threw.
    ''' </summary>
    <WebMethod()> _
    Public Function ApagarContacto(ByVal idcontacto As String) As Integer
        Dim cmdSQL As String
        Try
            conexao.Open()
            cmdSQL = "delete from contactos where idcontacto=:idcontacto"
            Dim comando As OracleCommand = New OracleCommand(cmdSQL, conexao)
            ' The parameter name has no colon, yet it is matched to :idcontacto in the statement
            ' text. The type is inferred from the String value.
            comando.Parameters.AddWithValue("idcontacto", idcontacto)
            Dim rows As Integer = comando.ExecuteNonQuery()
            Return rows
        Catch ex As Exception
            Return 0
        Finally
            conexao.Close()
        End Try

    End Function

    ''' <summary>
    ''' AlterarContacto rewrites the name, contact value and contact type of one contact. The three
    ''' new values are placed in the SQL text with doubled quotes, while the id is bound as
    ''' :idcontacto.
    ''' </summary>
    <WebMethod()> _
    Public Function AlterarContacto(ByVal nomecontacto As String, ByVal contacto As String, ByVal tipocontacto As String, ByVal idcontacto As String) As Integer
        Dim cmdSQL As String
        Try

            conexao.Open() 'liga à BD
            ' The type is written as a quoted literal, so the database converts it if
            ' idtipocontacto is numeric. For example, '3' becomes 3.
            cmdSQL = "update contactos set nomecontacto='" + Replace(nomecontacto, "'", "''") + "',contacto='" + Replace(contacto, "'", "''") + "',idtipocontacto='" + Replace(tipocontacto, "'", "''") + "' where idcontacto=:idcontacto"
            Dim comando As OracleCommand = New OracleCommand(cmdSQL, conexao)
            comando.Parameters.AddWithValue("idcontacto", idcontacto)
            Dim rows As Integer = comando.ExecuteNonQuery()
            ' The result is the number of rows updated: 1 for an existing id, 0 for an unknown id
            ' or any exception.
            Return rows
        Catch ex As Exception
            Return 0
        Finally
            conexao.Close()
        End Try

    End Function

    ''' <summary>
    ''' AlterarUtilizador updates the name and password of one row in the utilizadores table, keyed
    ''' by the bound :idutilizador. That table differs from the utilizador_bda table used by the
    ''' other user methods.
    ''' </summary>
    <WebMethod()> _
    Public Function AlterarUtilizador(ByVal nome As String, ByVal password As String, ByVal idutilizador As String) As Integer
        Dim cmdSQL As String
        Try
            conexao.Open()
            ' Both new values are quoted with doubled single quotes and concatenated into the
            ' statement. Only the key is a bind variable.
            cmdSQL = "update utilizadores set nome='" + Replace(nome, "'", "''") + "',password='" + Replace(password, "'", "''") + "' where idutilizador=:idutilizador"
            Dim comando As OracleCommand = New OracleCommand(cmdSQL, conexao)
            comando.Parameters.AddWithValue("idutilizador", idutilizador)
            Dim rows As Integer = comando.ExecuteNonQuery()
            Return rows

        Catch ex As Exception
            Return 0
        Finally
            conexao.Close()
        End Try
    End Function

    ''' <summary>
    ''' DevolveUtilizadores_da_familia joins the family and utilizador_bda tables on nome_familia.
    ''' It returns one row per user of the given family, with the family's fields repeated on each
    ''' row.
    ''' </summary>
    <WebMethod()> _
    Public Function DevolveUtilizadores_da_familia(ByVal id_familia As String) As DataTable
        Dim comando As OracleCommand
        Dim da As OracleDataAdapter
        Dim ds As DataSet
        da = New OracleDataAdapter()
        ds = New DataSet()

        Try
            conexao.Open()
            ' The join condition keeps only users whose nome_familia matches a family row. The
            ' last condition then picks the requested family, for example 'Silva', with quotes
            ' doubled.
            comando = New OracleCommand("select username,familia.nome_familia,nome, morada, localidade,codigo_postal, telefone, email, permisoes,seg_nome_familia, numero_membros  from familia,utilizador_bda where utilizador_bda.nome_familia=familia.nome_familia and familia.nome_familia='" + Replace(id_familia, "'", "''") + "'", conexao)
            da.SelectCommand = comando
            da.Fill(ds)

            da.Dispose()
            comando.Dispose()

            ' A family with no users yields an empty table, not Nothing. Nothing is returned only
            ' after an exception.
            Return ds.Tables(0)

        Catch ex As Exception
            MsgBox(ex.Message())

        Finally
            conexao.Close()
        End Try

    End Function


    ''' <summary>
    ''' Devolve_Despesas_Utiliz has no WebMethod attribute, so it is reachable only from code in
    ''' this class. It selects every column of the table function f_devolve_despesas for one user
    ''' id.
    ''' </summary>
    Public Function Devolve_Despesas_Utiliz(ByVal id_utilizador As String) As DataTable
        Dim comando As OracleCommand
        Dim da As OracleDataAdapter
        Dim ds As DataSet
        da = New OracleDataAdapter()
        ds = New DataSet()

        Try
            conexao.Open()
            ' The id is passed as the bind variable :id_utilizador into the function call inside
            ' the FROM clause. Every row the function returns becomes a row of the result table.
            comando = New OracleCommand("select * from f_devolve_despesas(:id_utilizador)", conexao)
            comando.Parameters.AddWithValue("id_utilizador", id_utilizador)
            da.SelectCommand = comando
            da.Fill(ds)

            da.Dispose()
            comando.Dispose()

            Return ds.Tables(0)

        Catch ex As Exception
            MsgBox(ex.Message())

        Finally
            conexao.Close()
        End Try

    End Function

    ''' <summary>
    ''' ExisteNome_Familia_utilizador answers the reverse question to Nome_Familia_Existe. It
    ''' returns 1 when a name is free and 0 when it is taken. pi_F_ou_U picks the table: "f" for
    ''' families, "u" for usernames.
    ''' </summary>
    <WebMethod()> _
    Public Function ExisteNome_Familia_utilizador(ByVal pi_F_ou_U As String, ByVal pi_nome As String) As Integer
        ' funcao devolve 0 se existir uma familia e 1 senao existe (nao deixar criar uma familia ja existente)
        Dim da As OracleDataAdapter
        ' da and ds are created but never used; all reading is done through lerdados.
        Dim ds As DataSet
        da = New OracleDataAdapter()
        ds = New DataSet()
        Dim tabela As DataTable

        Try
            'verifica se existe uma familia com o mesmo nome
            If (pi_F_ou_U.Equals("f")) Then
                ' lerdados opens and closes the connection itself. A failure there leaves tabela
                ' as Nothing, and the later Rows access throws into the catch.
                tabela = lerdados("select  familia.nome_familia from familia where familia.nome_familia ='" + Replace(pi_nome, "'", "''") + "'")
            Else
                ' Equals is case-sensitive. "U" or "F" in upper case fall through to the Return 0
                ' below, just like any other letter.
                If (pi_F_ou_U.Equals("u")) Then
                    tabela = lerdados("select username from utilizador_bda where username = '" + Replace(pi_nome, "'", "''") + "'")
                Else
                    ' An unknown selector gives 0, the same as "name taken". Callers that only
                    ' test for 1 treat it as not allowed.
                    Return 0
                End If

            End If

            'se o nome da familia nao existir permite criar 
            If (tabela.Rows.Count = 0) Then
                ' No matching row means the name is free. For example, pi_F_ou_U = "u" with an
                ' unused username returns 1.
                Return 1
            Else
                Return 0
            End If

        Catch ex As Exception
            Return 0

        Finally
            ' lerdados has already closed the connection. Closing it again here does not throw, so
            ' Finally is harmless on every path.
            conexao.Close()
        End Try

    End Function



#End Region

End Class
