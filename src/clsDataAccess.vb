' ADO.NET access to the back office's SQL Server database. On the caller's command it runs on
' that command's connection and transaction; given Nothing, it opens its own connection from the
' DbConnectionStringMain setting for each call.
Imports System.Configuration
Imports System.Data.SqlClient

Public Class clsDataAccess

    ''' <summary>
    ''' The caller's command, or Nothing; every call reuses it, replacing its text and parameters.
    ''' </summary>
    Private objSqlCommand As SqlCommand

    Public Sub New(ByVal parobjSqlCommand As SqlCommand)
        objSqlCommand = parobjSqlCommand
    End Sub

    Public Function GetConnectionString(ByVal parstrName As String) As String
        Dim objSetting As ConnectionStringSettings = ConfigurationManager.ConnectionStrings(parstrName)
        ' A name missing from connectionStrings falls back to the appSettings entry of the same
        ' name.
        If objSetting Is Nothing Then Return ConfigurationManager.AppSettings(parstrName)
        Return objSetting.ConnectionString
    End Function

    Public Function GetCommandObject() As SqlCommand
        ' Returns a new, unopened connection each time; Run opens it and closes it after the
        ' statement.
        Return New SqlCommand("", New SqlConnection(GetConnectionString("DbConnectionStringMain")))
    End Function

    Private Function Run(Of T)(ByVal parstrSQL As String, ByVal parfnWork As Func(Of SqlCommand, T)) As T
        Dim objCommand As SqlCommand = If(objSqlCommand, GetCommandObject())
        ' Run opens and later closes only a connection it found closed, and it closes that
        ' connection even when the work throws. A caller's open connection, and any transaction on
        ' its command, are left as they are.
        Dim blOwnConnection As Boolean = objCommand.Connection.State <> ConnectionState.Open
        objCommand.CommandText = parstrSQL
        objCommand.CommandType = CommandType.Text
        ' Clearing keeps parameters added for an earlier statement off this one.
        objCommand.Parameters.Clear()
        If blOwnConnection Then objCommand.Connection.Open()
        Try
            Return parfnWork(objCommand)
        Finally
            If blOwnConnection Then objCommand.Connection.Close()
        End Try
    End Function

    Public Function ExecuteScalar(ByVal parstrSQL As String) As Object
        Return Run(parstrSQL, Function(c) c.ExecuteScalar())
    End Function

    Public Function ExecuteNonQuery(ByVal parstrSQL As String) As Integer
        Return Run(parstrSQL, Function(c) c.ExecuteNonQuery())
    End Function

    Public Function GetDataSetBySQLQuery(ByVal parstrSQL As String) As DataSet
        Return Run(parstrSQL, Function(c)
                                  Dim dsResult As New DataSet
                                  Call New SqlDataAdapter(c).Fill(dsResult)
                                  Return dsResult
                              End Function)
    End Function

    Public Function GetTableBySQLQuery(ByVal parstrSQL As String) As DataTable
        Dim dsResult As DataSet = GetDataSetBySQLQuery(parstrSQL)
        ' A statement with no result set, such as an UPDATE, gives an empty table instead of
        ' failing on Tables(0).
        If dsResult.Tables.Count = 0 Then Return New DataTable
        Return dsResult.Tables(0)
    End Function

End Class
