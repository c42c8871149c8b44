' Stand-in for System.Data.OracleClient: no Oracle server can be had here. Only the members WebService.vb
' calls, handing its commands on to PostgreSQL through Npgsql.
Namespace System.Data.OracleClient

    Public Enum OracleType
        Cursor
        DateTime
        LongVarChar
        Number
        VarChar
    End Enum

    Public Class OracleConnection
        Friend ReadOnly Inner As NpgsqlConnection

        Public Sub New(connectionString As String)
            Inner = New NpgsqlConnection(connectionString)
        End Sub

        Public Sub Open()
            Inner.Open()
        End Sub

        Public Sub Close()
            Inner.Close()
        End Sub
    End Class

    Public Class OracleParameter
        Public Property Value As Object
        Public Property Direction As ParameterDirection = ParameterDirection.Input
        Friend ReadOnly Name As String
        Friend ReadOnly Type As OracleType

        Public Sub New(name As String, type As OracleType)
            Me.Name = name.ToLowerInvariant()
            Me.Type = type
        End Sub

        Public Sub New(name As String, type As OracleType, size As Integer)
            ' The size is dropped here, while the library's OracleParameter keeps it as its Size.
            Me.New(name, type)
        End Sub

        ' Sent as text of no type, so that PostgreSQL converts it to the type of its column or argument, as Oracle does.
        ' Npgsql gives a function's result to Output parameters only, so a ReturnValue one goes as Output.
        Friend Function ToNpgsql() As NpgsqlParameter
            Dim text As String = If(TypeOf Value Is Date, CDate(Value).ToString("yyyy-MM-dd HH:mm:ss"), Convert.ToString(Value, CultureInfo.InvariantCulture))
            Return New NpgsqlParameter(Name, NpgsqlDbType.Unknown) With {.Value = If(Value Is Nothing, DBNull.Value, text), .Direction = If(Direction = ParameterDirection.ReturnValue, ParameterDirection.Output, Direction)}
        End Function
    End Class

    Public Class OracleParameterCollection
        Friend ReadOnly Items As New List(Of OracleParameter)

        Public Function Add(parameter As OracleParameter) As OracleParameter
            Items.Add(parameter)
            Return parameter
        End Function

        Public Function AddWithValue(name As String, value As Object) As OracleParameter
            Return Add(New OracleParameter(name, OracleType.VarChar) With {.Value = value})
        End Function

        Default Public ReadOnly Property Item(name As String) As OracleParameter
            Get
                ' A name that no parameter has gives Nothing here, whereas the library's
                ' collection throws for it.
                Return Items.Find(Function(p) p.Name = name.ToLowerInvariant())
            End Get
        End Property
    End Class

    Public Class OracleCommand
        Public Property Connection As OracleConnection
        Public Property CommandText As String
        Public Property CommandType As CommandType = CommandType.Text
        Public ReadOnly Property Parameters As New OracleParameterCollection()

        Public Sub New()
        End Sub

        Public Sub New(commandText As String, connection As OracleConnection)
            Me.CommandText = commandText
            Me.Connection = connection
        End Sub

        ' A PostgreSQL function reports no rows changed, so a stored procedure's are read off the transaction's table statistics.
        Public Function ExecuteNonQuery() As Integer
            Using command = ToNpgsql(), transaction = Connection.Inner.BeginTransaction()
                Dim before = RowsChanged()
                Dim rows = command.ExecuteNonQuery()
                If CommandType = CommandType.StoredProcedure Then rows = RowsChanged() - before
                transaction.Commit()
                For Each p In Parameters.Items.Where(Function(x) x.Direction <> ParameterDirection.Input)
                    p.Value = command.Parameters(p.Name).Value
                Next
                Return rows
            End Using
        End Function

        Private Function RowsChanged() As Integer
            Using count As New NpgsqlCommand("select coalesce(sum(n_tup_ins + n_tup_upd + n_tup_del), 0) from pg_stat_xact_user_tables", Connection.Inner)
                Return CInt(count.ExecuteScalar())
            End Using
        End Function

        ' A Cursor parameter is no argument: it stands for the rows the function returns.
        Friend Function ToNpgsql() As NpgsqlCommand
            Dim command As New NpgsqlCommand(CommandText, Connection.Inner) With {.CommandType = CommandType}
            For Each p In Parameters.Items.Where(Function(x) x.Type <> OracleType.Cursor)
                command.Parameters.Add(p.ToNpgsql())
            Next
            Return command
        End Function

        ''' <summary>
        ''' Does nothing here, while the library's Dispose releases the command; the Npgsql commands
        ''' this stub builds are disposed where they are used instead.
        ''' </summary>
        Public Sub Dispose()
        End Sub
    End Class

    Public Class OracleDataAdapter
        Public Property SelectCommand As OracleCommand

        Public Sub New()
        End Sub

        Public Sub New(selectCommand As OracleCommand)
            Me.SelectCommand = selectCommand
        End Sub

        Public Function Fill(dataSet As DataSet) As Integer
            Using command = SelectCommand.ToNpgsql(), adapter As New NpgsqlDataAdapter(command)
                Return adapter.Fill(dataSet)
            End Using
        End Function

        ''' <summary>
        ''' Empty here too, while the library's adapter releases its resources on Dispose.
        ''' </summary>
        Public Sub Dispose()
        End Sub
    End Class

End Namespace
