' Test helper: connection to the SQL Server stand-in (App.config) and parameterized setup SQL.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module StandInDatabase

    Public Function OpenConnection() As SqlConnection
        Dim objConnection As New SqlConnection(Configuration.ConfigurationManager.ConnectionStrings("DbConnectionStringMain").ConnectionString)
        objConnection.Open()
        Return objConnection
    End Function

    ' Runs SQL whose values @p0, @p1, ... are given in order; returns the first value it selects.
    Public Function Execute(parstrSql As String, ParamArray parobjValues As Object()) As Object
        Using objConnection As SqlConnection = OpenConnection(), objCommand As New SqlCommand(parstrSql, objConnection)
            For intIndex As Integer = 0 To parobjValues.Length - 1
                objCommand.Parameters.AddWithValue("@p" & intIndex, parobjValues(intIndex))
            Next
            Return objCommand.ExecuteScalar()
        End Using
    End Function

End Module
