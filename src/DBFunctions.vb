''' <summary>
''' Runs SQL on the connection that dsnType (the ADO.NET provider's invariant name) and dsnStr name.
''' </summary>
Module DBFunctions
    Function getdata(ByVal dsnType As String, ByVal dsnStr As String, ByVal sql As String) As DataTable
        Dim factory As DbProviderFactory = DbProviderFactories.GetFactory(dsnType)
        getdata = New DataTable
        Using conn As DbConnection = factory.CreateConnection()
            conn.ConnectionString = dsnStr
            Dim adapter As DbDataAdapter = factory.CreateDataAdapter()
            adapter.SelectCommand = conn.CreateCommand()
            adapter.SelectCommand.CommandText = sql
            adapter.Fill(getdata)
        End Using
    End Function

    ' Returns "" when the statement ran, else the error's message.
    Function exec_sql(ByVal dsnType As String, ByVal dsnStr As String, ByVal sql As String) As String
        Try
            Using conn As DbConnection = DbProviderFactories.GetFactory(dsnType).CreateConnection()
                conn.ConnectionString = dsnStr
                conn.Open()
                Dim cmd As DbCommand = conn.CreateCommand()
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
            End Using
            Return ""
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
End Module
