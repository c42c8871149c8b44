' Calls the running service as its clients do, SOAP 1.1 over HTTP, and its database for what no web method writes.
Module Service
    ''' <summary>
    ''' One client serves every call of the run.
    ''' </summary>
    Private ReadOnly Client As New HttpClient()
    Private ReadOnly Tempuri As XNamespace = "http://tempuri.org/"
    Private ReadOnly Envelope As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"

    ' The method's result element; a fault has none, and fails the call.
    Function CallService(method As String, ParamArray args() As Object) As XElement
        ' Arguments alternate name and value; each pair becomes a child of the method's element in
        ' the tempuri namespace, and an odd count throws on the missing value.
        Dim body As New XElement(Tempuri + method)
        For i = 0 To args.Length - 1 Step 2
            ' XElement turns a Date into XML dateTime text and a number into plain text.
            body.Add(New XElement(Tempuri + CStr(args(i)), args(i + 1)))
        Next
        Dim request As New HttpRequestMessage(HttpMethod.Post, "http://127.0.0.1:8080/WebService.asmx")
        request.Content = New StringContent(New XElement(Envelope + "Envelope", New XElement(Envelope + "Body", body)).ToString(), Text.Encoding.UTF8, "text/xml")
        ' SOAP 1.1 names the method in a quoted SOAPAction header.
        request.Headers.Add("SOAPAction", """http://tempuri.org/" & method & """")
        ' Blocks for the reply; the body is parsed whatever the HTTP status, so a fault reaches
        ' the Single below.
        Dim answer = XDocument.Parse(Client.Send(request).Content.ReadAsStringAsync().Result)
        Return answer.Descendants(Tempuri + (method & "Result")).Single()
    End Function

    Function Number(method As String, ParamArray args() As Object) As Integer
        Return CInt(CallService(method, args).Value)
    End Function

    ' A DataTable result: the values of one column, row by row.
    Function Column(name As String, method As String, ParamArray args() As Object) As String()
        ' A row without that column fails, since Element then gives Nothing.
        Return CallService(method, args).Descendants("Table").Select(Function(row) row.Element(name).Value).ToArray()
    End Function

    Function Sql(command As String) As Object
        Using connection As New NpgsqlConnection("Host=127.0.0.1;Port=55432;Username=postgres;Database=postgres")
            connection.Open()
            ' Gives the first column of the first row as it comes back: count(*) arrives as a
            ' Long, hence the 0L in the asserts.
            Return New NpgsqlCommand(command, connection).ExecuteScalar()
        End Using
    End Function

    Function Unique(prefix As String) As String
        ' Eight hex digits of a new GUID keep names apart across tests and runs against the same
        ' database.
        Return prefix & Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    Function NewFamily(Optional password As String = "segredo") As String
        Dim name = Unique("fam")
        Assert.Equal(1, Number("CriarFamilia", "PI_NOME_FAMILIA", name, "PI_SEG_NOME", "Silva", "PI_PASSWORD", password, "PI_NUM_MEMBROS", 3))
        Return name
    End Function

    Function NewUser(familia As String, Optional password As String = "pw") As String
        Dim name = Unique("user")
        Assert.Equal(1, Number("NOVO_UTILIZADOR", "PI_USERNAME", name, "PI_NOME_FAMILIA", familia, "PI_NOME", "Ana", "PI_MORADA", "Rua 1",
            "PI_LOCALIDADE", "Porto", "PI_CODIGO_POSTAL", "4000", "PI_TELEFONE", 220000000, "PI_EMAIL", "a@b.pt", "PI_PERMISOES", "admin", "PI_PASSWORD", password))
        Return name
    End Function
End Module
