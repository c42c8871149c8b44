''' <summary>
''' Exercises the service's family and user web methods end to end, calling them over SOAP through
''' the Service module and checking both the number each returns and what the get methods read back
''' afterwards. Every test makes its own families and users under unique names with NewFamily and
''' NewUser, so no test depends on another's data or on rows left by earlier runs. The methods
''' answer 1 for a success or a match and 0 for a refusal or a miss, and most tests assert both
''' cases.
''' </summary>
Public Class UtilizadorTests

    <Fact>
    Public Sub HelloWorld_answers()
        Assert.Equal("Hello World", CallService("HelloWorld").Value)
    End Sub

    <Fact>
    Public Sub CriarFamilia_refuses_a_name_twice()
        Dim familia = NewFamily()
        ' The same family name again is refused with 0, even with the other fields changed.
        Assert.Equal(0, Number("CriarFamilia", "PI_NOME_FAMILIA", familia, "PI_SEG_NOME", "Outra", "PI_PASSWORD", "x", "PI_NUM_MEMBROS", 1))
    End Sub

    <Fact>
    Public Sub FAMILIA_EXISTE_checks_the_password_that_ALTERAR_FAMILIA_sets()
        Dim familia = NewFamily("velha")
        ' Checked before and after ALTERAR_FAMILIA, so the old password stops matching once the
        ' new one is set.
        Assert.Equal(1, Number("FAMILIA_EXISTE", "pi_familia", familia, "pi_pass", "velha"))
        Assert.Equal(1, Number("ALTERAR_FAMILIA", "PI_NOME_FAMILIA", familia, "PI_SEG_NOME", "Costa", "PI_PASSWORD", "nova", "PI_NUM_MEMBROS", 4))
        Assert.Equal(0, Number("FAMILIA_EXISTE", "pi_familia", familia, "pi_pass", "velha"))
        Assert.Equal(1, Number("FAMILIA_EXISTE", "pi_familia", familia, "pi_pass", "nova"))
        ' A name never created is no family to change, so the result is 0.
        Assert.Equal(0, Number("ALTERAR_FAMILIA", "PI_NOME_FAMILIA", Unique("fam"), "PI_SEG_NOME", "Costa", "PI_PASSWORD", "nova", "PI_NUM_MEMBROS", 4))
    End Sub

    <Fact>
    Public Sub NOVO_UTILIZADOR_refuses_a_username_twice_and_a_family_that_is_not_there()
        Dim familia = NewFamily()
        Dim user = NewUser(familia)
        Assert.Equal(familia, CallService("get_familia", "pi_username", user).Value)
        ' A username already taken is refused, even with other details.
        Assert.Equal(0, Number("NOVO_UTILIZADOR", "PI_USERNAME", user, "PI_NOME_FAMILIA", familia, "PI_NOME", "Rui", "PI_MORADA", "", "PI_LOCALIDADE", "",
            "PI_CODIGO_POSTAL", "", "PI_TELEFONE", 1, "PI_EMAIL", "", "PI_PERMISOES", "", "PI_PASSWORD", "x"))
        ' So is a family name that was never created.
        Assert.Equal(0, Number("NOVO_UTILIZADOR", "PI_USERNAME", Unique("user"), "PI_NOME_FAMILIA", Unique("fam"), "PI_NOME", "Rui", "PI_MORADA", "",
            "PI_LOCALIDADE", "", "PI_CODIGO_POSTAL", "", "PI_TELEFONE", 1, "PI_EMAIL", "", "PI_PERMISOES", "", "PI_PASSWORD", "x"))
    End Sub

    <Fact>
    Public Sub UTILIZADOR_EXISTE_checks_the_password()
        Dim user = NewUser(NewFamily(), "certa")
        Assert.Equal(1, Number("UTILIZADOR_EXISTE", "name", user, "pass", "certa"))
        Assert.Equal(0, Number("UTILIZADOR_EXISTE", "name", user, "pass", "errada"))
    End Sub

    <Fact>
    Public Sub UTILIZADOR_EXISTE_PERM_checks_password_and_family()
        Dim familia = NewFamily(), outra = NewFamily()
        Dim user = NewUser(familia, "certa")
        Assert.Equal(1, Number("UTILIZADOR_EXISTE_PERM", "name", user, "pass", "certa", "pi_familia", familia))
        ' The right password with another family still gives 0.
        Assert.Equal(0, Number("UTILIZADOR_EXISTE_PERM", "name", user, "pass", "certa", "pi_familia", outra))
        Assert.Equal(0, Number("UTILIZADOR_EXISTE_PERM", "name", user, "pass", "errada", "pi_familia", familia))
    End Sub

    <Fact>
    Public Sub ALTERAR_UTILIZADOR_changes_what_get_Dados_Utilizador_shows()
        Dim familia = NewFamily(), outra = NewFamily()
        Dim user = NewUser(familia)
        ' Moves the user to outra along with new details, which get_Dados_Utilizador must then
        ' show.
        Assert.Equal(1, Number("ALTERAR_UTILIZADOR", "PI_USERNAME", user, "PI_NOME_FAMILIA", outra, "PI_NOME", "Rita", "PI_MORADA", "Rua 2",
            "PI_LOCALIDADE", "Braga", "PI_CODIGO_POSTAL", "4700", "PI_TELEFONE", 253000000, "PI_EMAIL", "r@b.pt", "PI_PERMISOES", "user", "PI_PASSWORD", "nova"))
        Dim dados = CallService("get_Dados_Utilizador", "p_i_Utilizador", user).Descendants("Table").Single()
        ' The telephone number reads back as text.
        Assert.Equal({outra, "Rita", "Braga", "253000000", "nova"},
            {dados.Element("nome_familia").Value, dados.Element("nome").Value, dados.Element("localidade").Value, dados.Element("telefone").Value, dados.Element("password").Value})
    End Sub

    <Fact>
    Public Sub ALTERAR_Permissoes_UTILIZADOR_sets_them()
        Dim user = NewUser(NewFamily())
        Assert.Equal(1, Number("ALTERAR_Permissoes_UTILIZADOR", "PI_USERNAME", user, "PI_PERMISOES", "leitura"))
        ' The permissions come back as the permisoes column of the user's single row.
        Assert.Equal({"leitura"}, Column("permisoes", "get_Dados_Utilizador", "p_i_Utilizador", user))
        ' An unknown username changes nothing, so the result is 0.
        Assert.Equal(0, Number("ALTERAR_Permissoes_UTILIZADOR", "PI_USERNAME", Unique("user"), "PI_PERMISOES", "leitura"))
    End Sub

    <Fact>
    Public Sub get_Utilizador_and_DevolveUtilizadores_da_familia_list_only_that_familys_users()
        Dim familia = NewFamily(), outra = NewFamily()
        Dim users = {NewUser(familia), NewUser(familia)}
        ' A user in another family, who must appear in neither list.
        NewUser(outra)
        ' get_Utilizador is expected in sorted order, while DevolveUtilizadores_da_familia is
        ' sorted before comparing, so its order is not relied on.
        Array.Sort(users)
        Assert.Equal(users, Column("username", "get_Utilizador", "p_i_Familia", familia))
        Assert.Equal(users, Column("username", "DevolveUtilizadores_da_familia", "id_familia", familia).OrderBy(Function(u) u))
        ' One row per user, each carrying the Silva that NewFamily gives the family.
        Assert.Equal({"Silva", "Silva"}, Column("seg_nome_familia", "DevolveUtilizadores_da_familia", "id_familia", familia))
    End Sub

    <Fact>
    Public Sub Nome_Familia_Existe_and_ExisteNome_Familia_utilizador_tell_taken_names()
        Dim familia = NewFamily()
        Dim user = NewUser(familia)
        Assert.Equal(1, Number("Nome_Familia_Existe", "nome", familia))
        Assert.Equal(0, Number("Nome_Familia_Existe", "nome", Unique("fam")))
        ' This method answers the other way round: 0 when the name is taken and 1 when it is free.
        ' Here f checks family names and u checks usernames, and any other kind, such as x, gives
        ' 0 even for a free name.
        Assert.Equal(0, Number("ExisteNome_Familia_utilizador", "pi_F_ou_U", "f", "pi_nome", familia))
        Assert.Equal(1, Number("ExisteNome_Familia_utilizador", "pi_F_ou_U", "f", "pi_nome", Unique("fam")))
        Assert.Equal(0, Number("ExisteNome_Familia_utilizador", "pi_F_ou_U", "u", "pi_nome", user))
        Assert.Equal(1, Number("ExisteNome_Familia_utilizador", "pi_F_ou_U", "u", "pi_nome", Unique("user")))
        Assert.Equal(0, Number("ExisteNome_Familia_utilizador", "pi_F_ou_U", "x", "pi_nome", Unique("user")))
    End Sub
End Class
