' Stand-in for Microsoft SQL Server, which can't run here. It listens on 127.0.0.1, speaks the
' part of the TDS protocol that System.Data.SqlClient uses, and hands each statement on to a
' local PostgreSQL database (schema.sql) after generic rewrites of T-SQL idioms (TSql.vb).
' Arguments: port (default 14330), PostgreSQL connection string (default: setting STANDIN_PG).
Module Program

    Sub Main(args As String())
        Dim intPort As Integer = If(args.Length > 0, CInt(args(0)), 14330)
        Dim strPg As String = If(args.Length > 1, args(1), Environment.GetEnvironmentVariable("STANDIN_PG"))
        If String.IsNullOrEmpty(strPg) Then strPg = "Host=127.0.0.1;Username=standin;Password=standin;Database=corebanking"
        Dim objListener As New TcpListener(IPAddress.Loopback, intPort)
        objListener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & intPort)
        Do
            Dim objClient As TcpClient = objListener.AcceptTcpClient()
            Dim objThread As New Threading.Thread(Sub() RunSession(objClient, strPg))
            objThread.IsBackground = True
            objThread.Start()
        Loop
    End Sub

    Private Sub RunSession(objClient As TcpClient, strPg As String)
        Try
            Using objClient
                Call New TdsSession(objClient.GetStream(), strPg).Run()
            End Using
        Catch ex As Exception
            Console.WriteLine("session ended: " & ex.Message)
        End Try
    End Sub

End Module
