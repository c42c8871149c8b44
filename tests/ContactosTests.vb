' Nothing in the service adds contacts or utilizadores: these tests put theirs in with SQL of their own.
Public Class ContactosTests
    ''' <summary>
    ''' Inserts one row keyed one above the table's largest key (1 on an empty table, by coalesce),
    ''' with the given values after the key in column order, and returns the new key: with keys 3
    ''' and 7 present, the row gets 8.
    ''' </summary>
    Private Shared Function NewId(table As String, key As String, values As String) As Integer
        Return CInt(Sql($"insert into {table} select coalesce(max({key}), 0) + 1, {values} from {table} returning {key}"))
    End Function

    <Fact>
    Public Sub ApagarContacto_deletes_that_contact()
        Dim id = NewId("contactos", "idcontacto", "'Ana', '912345678', 1")
        Assert.Equal(1, Number("ApagarContacto", "idcontacto", id))
        Assert.Equal(0L, Sql($"select count(*) from contactos where idcontacto = {id}"))
        ' Deleting the same id again finds no row and reports 0.
        Assert.Equal(0, Number("ApagarContacto", "idcontacto", id))
    End Sub

    <Fact>
    Public Sub AlterarContacto_changes_its_name_contact_and_type()
        Dim id = NewId("contactos", "idcontacto", "'Ana', '912345678', 1")
        Assert.Equal(1, Number("AlterarContacto", "nomecontacto", "Rui", "contacto", "rui@b.pt", "tipocontacto", "2", "idcontacto", id))
        ' Joining the three columns checks them in one read; tipocontacto "2" lands in
        ' idtipocontacto.
        Assert.Equal("Rui rui@b.pt 2", CStr(Sql($"select nomecontacto || ' ' || contacto || ' ' || idtipocontacto from contactos where idcontacto = {id}")))
        ' The negated key matches no row NewId made, so nothing changes and the count is 0.
        Assert.Equal(0, Number("AlterarContacto", "nomecontacto", "Rui", "contacto", "", "tipocontacto", "2", "idcontacto", -id))
    End Sub

    <Fact>
    Public Sub AlterarUtilizador_changes_its_name_and_password()
        Dim id = NewId("utilizadores", "idutilizador", "'Ana', 'velha'")
        Assert.Equal(1, Number("AlterarUtilizador", "nome", "Rita", "password", "nova", "idutilizador", id))
        Assert.Equal("Rita nova", CStr(Sql($"select nome || ' ' || password from utilizadores where idutilizador = {id}")))
        Assert.Equal(0, Number("AlterarUtilizador", "nome", "Rita", "password", "nova", "idutilizador", -id))
    End Sub
End Class
