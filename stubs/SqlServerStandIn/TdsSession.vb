' Part of the SQL Server stand-in: one client connection speaking the TDS protocol (pre-login
' without encryption, login, SQL batches, RPC calls, transactions, attention). Each statement is
' handed to PostgreSQL through TSql; rows, output parameters and errors go back as TDS tokens.
Public Class TdsSession

    Private ReadOnly objStream As NetworkStream
    Private ReadOnly objPg As NpgsqlConnection
    Private objTransaction As NpgsqlTransaction
    Private ReadOnly objOut As New MemoryStream()
    Private ReadOnly objSql As TSql

    Public Sub New(parobjStream As NetworkStream, parstrPg As String)
        objStream = parobjStream
        objPg = New NpgsqlConnection(parstrPg)
        objSql = New TSql(AddressOf Query)
    End Sub

    Public Sub Run()
        Using objPg
            Do
                Dim bytType As Byte
                Dim bytMessage As Byte() = ReadMessage(bytType)
                If bytMessage Is Nothing Then Exit Do
                Select Case bytType
                    Case &H12 : SendPreLogin()
                    Case &H10 : Login()
                    Case &H1 : Batch(Encoding.Unicode.GetString(bytMessage, HeadersLength(bytMessage), bytMessage.Length - HeadersLength(bytMessage)))
                    Case &H3 : Rpc(bytMessage)
                    Case &HE : TransactionRequest(bytMessage)
                    ' Attention only gets a DONE with the attention flag; the session handles one
                    ' request at a time, so nothing is cancelled, unlike SQL Server, which stops
                    ' the running request.
                    Case &H6 : Done(&H20, 0, 0, &HFD) : Flush()
                End Select
            Loop
        End Using
    End Sub

#Region " Packets "

    Private Function ReadMessage(ByRef parbytType As Byte) As Byte()
        Dim objMessage As New MemoryStream()
        Do
            Dim bytHeader As Byte() = ReadExactly(8)
            If bytHeader Is Nothing Then Return Nothing
            parbytType = bytHeader(0)
            Dim intLength As Integer = bytHeader(2) * 256 + bytHeader(3)
            Dim bytBody As Byte() = ReadExactly(intLength - 8)
            If bytBody Is Nothing Then Return Nothing
            objMessage.Write(bytBody, 0, bytBody.Length)
            ' Only the end-of-message bit of the status is read; the reset-connection bit, on
            ' which SQL Server resets the session, is ignored.
            If (bytHeader(1) And 1) = 1 Then Return objMessage.ToArray()
        Loop
    End Function

    Private Function ReadExactly(parintCount As Integer) As Byte()
        Dim bytBuffer(parintCount - 1) As Byte
        Dim intRead As Integer = 0
        While intRead < parintCount
            Dim intNow As Integer = objStream.Read(bytBuffer, intRead, parintCount - intRead)
            If intNow = 0 Then Return Nothing
            intRead += intNow
        End While
        Return bytBuffer
    End Function

    ' Sends what was written to objOut as reply packets of at most 4096 bytes.
    Private Sub Flush()
        Dim bytData As Byte() = objOut.ToArray()
        objOut.SetLength(0)
        Dim intOffset As Integer = 0
        Dim intPacket As Integer = 1
        Do
            Dim intCount As Integer = Math.Min(4088, bytData.Length - intOffset)
            Dim blnLast As Boolean = intOffset + intCount >= bytData.Length
            Dim bytHeader As Byte() = {&H4, If(blnLast, CByte(1), CByte(0)), CByte((intCount + 8) \ 256), CByte((intCount + 8) Mod 256), 0, 0, CByte(intPacket Mod 256), 0}
            objStream.Write(bytHeader, 0, 8)
            objStream.Write(bytData, intOffset, intCount)
            intOffset += intCount
            intPacket += 1
            If blnLast Then Exit Do
        Loop
    End Sub

    Private Shared Function HeadersLength(parbytMessage As Byte()) As Integer
        Return BitConverter.ToInt32(parbytMessage, 0)
    End Function

#End Region

#Region " Writing tokens "

    Private Sub WriteBytes(ParamArray parbytValues As Byte())
        objOut.Write(parbytValues, 0, parbytValues.Length)
    End Sub

    Private Sub WriteUShort(parintValue As Integer)
        WriteBytes(BitConverter.GetBytes(CUShort(parintValue)))
    End Sub

    Private Sub WriteBVarChar(parstrValue As String)
        WriteBytes(CByte(parstrValue.Length))
        WriteBytes(Encoding.Unicode.GetBytes(parstrValue))
    End Sub

    Private Sub WriteUsVarChar(parstrValue As String)
        WriteUShort(parstrValue.Length)
        WriteBytes(Encoding.Unicode.GetBytes(parstrValue))
    End Sub

    Private Sub Done(parintStatus As Integer, parlngRows As Long, parintCommand As Integer, Optional parbytToken As Byte = &HFD)
        WriteBytes(parbytToken)
        WriteUShort(parintStatus)
        WriteUShort(parintCommand)
        WriteBytes(BitConverter.GetBytes(parlngRows))
    End Sub

    ' Values are B_VARBYTE, or B_VARCHAR (length in characters) with parintUnit 2.
    Private Sub EnvChange(parbytType As Byte, parbytNew As Byte(), parbytOld As Byte(), Optional parintUnit As Integer = 1)
        WriteBytes(&HE3)
        WriteUShort(3 + parbytNew.Length + parbytOld.Length)
        WriteBytes(parbytType, CByte(parbytNew.Length \ parintUnit))
        WriteBytes(parbytNew)
        WriteBytes(CByte(parbytOld.Length \ parintUnit))
        WriteBytes(parbytOld)
    End Sub

    Private Sub SqlError(parstrMessage As String)
        Dim objSaved As Byte() = objOut.ToArray()
        objOut.SetLength(0)
        WriteBytes(BitConverter.GetBytes(50000))
        WriteBytes(1, 16)
        WriteUsVarChar(Left(parstrMessage, 4000))
        WriteBVarChar("SqlServerStandIn")
        WriteBVarChar("")
        WriteBytes(BitConverter.GetBytes(1))
        Dim bytToken As Byte() = objOut.ToArray()
        objOut.SetLength(0)
        objOut.Write(objSaved, 0, objSaved.Length)
        WriteBytes(&HAA)
        WriteUShort(bytToken.Length)
        WriteBytes(bytToken)
    End Sub

#End Region

#Region " Login and transactions "

    Private Sub SendPreLogin()
        ' VERSION, ENCRYPTION (not supported), INSTOPT, THREADID, MARS, terminator.
        Dim bytOptions As Byte()() = {New Byte() {15, 0, 0, 0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {}, New Byte() {0}}
        Dim intOffset As Integer = bytOptions.Length * 5 + 1
        For intIndex As Integer = 0 To bytOptions.Length - 1
            WriteBytes(CByte(intIndex), CByte(intOffset \ 256), CByte(intOffset Mod 256), 0, CByte(bytOptions(intIndex).Length))
            intOffset += bytOptions(intIndex).Length
        Next
        WriteBytes(&HFF)
        For Each bytOption As Byte() In bytOptions
            WriteBytes(bytOption)
        Next
        Flush()
    End Sub

    Private Sub Login()
        ' The login record is not read: any credentials are accepted and the database is always
        ' reported as corebanking, whereas SQL Server checks them and uses the requested database.
        objPg.Open()
        EnvChange(1, Encoding.Unicode.GetBytes("corebanking"), {}, 2)
        EnvChange(7, {9, 4, &HD0, 0, &H34}, {})
        WriteBytes(&HAD)
        WriteUShort(1 + 4 + 1 + 2 * 16 + 4)
        WriteBytes(1, &H74, 0, 0, &H4)
        WriteBVarChar("SqlServerStandIn")
        WriteBytes(15, 0, 0, 0)
        Done(0, 0, 0)
        Flush()
    End Sub

    Private Sub TransactionRequest(parbytMessage As Byte())
        Dim intStart As Integer = HeadersLength(parbytMessage)
        ' The descriptor is always 1, while SQL Server gives each transaction its own.
        Dim bytDescriptor As Byte() = BitConverter.GetBytes(1L)
        Select Case BitConverter.ToUInt16(parbytMessage, intStart)
            Case 5
                ' The isolation level in the request is not read, so PostgreSQL's default applies,
                ' unlike SQL Server.
                objTransaction = objPg.BeginTransaction()
                EnvChange(8, bytDescriptor, {})
            Case 7, 8
                Dim blnCommit As Boolean = BitConverter.ToUInt16(parbytMessage, intStart) = 7
                If objTransaction IsNot Nothing Then
                    If blnCommit Then objTransaction.Commit() Else objTransaction.Rollback()
                    objTransaction = Nothing
                End If
                EnvChange(If(blnCommit, CByte(9), CByte(10)), {}, bytDescriptor)
        End Select
        Done(0, 0, 0)
        Flush()
    End Sub

#End Region

#Region " Statements "

    ' Runs one PostgreSQL statement and returns its reader; TSql calls this for each statement.
    Private Function Query(parstrSql As String, parobjParameters As Dictionary(Of String, Object)) As NpgsqlDataReader
        Dim objCommand As New NpgsqlCommand(parstrSql, objPg, objTransaction)
        If parobjParameters IsNot Nothing Then
            For Each objPair In parobjParameters
                ' Text goes untyped, so that PostgreSQL reads it as it reads a literal.
                If TypeOf objPair.Value Is String Then
                    objCommand.Parameters.Add(New NpgsqlParameter(objPair.Key, NpgsqlDbType.Unknown) With {.Value = objPair.Value})
                Else
                    objCommand.Parameters.AddWithValue(objPair.Key, If(objPair.Value, DBNull.Value))
                End If
            Next
        End If
        Return objCommand.ExecuteReader()
    End Function

    Private Sub Batch(parstrSql As String)
        Try
            Using objSavepoint As New PgSavepoint(objPg, objTransaction)
                For Each objResult As TSql.Result In objSql.RunBatch(parstrSql)
                    WriteResult(objResult)
                    Done(&H11, objResult.RowCount, &HC1)
                Next
                objSavepoint.Keep()
            End Using
            Done(0, 0, 0)
        Catch ex As Exception
            SqlError(ex.Message)
            Done(&H2, 0, 0)
        End Try
        Flush()
    End Sub

    Private Sub Rpc(parbytMessage As Byte())
        Dim intPos As Integer = HeadersLength(parbytMessage)
        Dim strName As String
        Dim intNameLength As Integer = BitConverter.ToUInt16(parbytMessage, intPos)
        intPos += 2
        If intNameLength = &HFFFF Then
            ' Of the procedure ids SQL Server accepts in place of a name, only 10 is known here;
            ' any other id leaves the name empty.
            strName = If(BitConverter.ToUInt16(parbytMessage, intPos) = 10, "sp_executesql", "")
            intPos += 2
        Else
            strName = Encoding.Unicode.GetString(parbytMessage, intPos, intNameLength * 2)
            intPos += intNameLength * 2
        End If
        intPos += 2
        Dim objParameters As New List(Of TSql.Parameter)
        While intPos < parbytMessage.Length
            Dim objParameter As New TSql.Parameter()
            Dim intLength As Integer = parbytMessage(intPos)
            objParameter.Name = Encoding.Unicode.GetString(parbytMessage, intPos + 1, intLength * 2).TrimStart("@"c)
            intPos += 1 + intLength * 2
            objParameter.IsOutput = (parbytMessage(intPos) And 1) = 1
            intPos += 1
            objParameter.Value = TdsValues.ReadValue(parbytMessage, intPos, objParameter.TypeInfo)
            objParameters.Add(objParameter)
        End While
        Try
            Dim objResults As List(Of TSql.Result)
            Using objSavepoint As New PgSavepoint(objPg, objTransaction)
                If strName = "sp_executesql" Then
                    objResults = objSql.RunBatch(CStr(objParameters(0).Value), objParameters.Skip(2).ToList())
                Else
                    objResults = objSql.RunProcedure(strName, objParameters)
                End If
                objSavepoint.Keep()
            End Using
            For Each objResult As TSql.Result In objResults
                WriteResult(objResult)
                Done(&H11, objResult.RowCount, &HC1, &HFF)
            Next
            WriteBytes(&H79)
            WriteBytes(BitConverter.GetBytes(0))
            Dim intOrdinal As Integer = 0
            For Each objParameter As TSql.Parameter In objParameters
                If objParameter.IsOutput Then
                    WriteBytes(&HAC)
                    WriteUShort(intOrdinal)
                    WriteBVarChar("@" & objParameter.Name)
                    WriteBytes(1, 0, 0, 0, 0, 0, 0)
                    WriteBytes(objParameter.TypeInfo)
                    TdsValues.WriteValue(objOut, objParameter.TypeInfo, objParameter.Value)
                End If
                intOrdinal += 1
            Next
            Done(0, 0, 0, &HFE)
        Catch ex As Exception
            SqlError(ex.Message)
            Done(&H2, 0, 0, &HFE)
        End Try
        Flush()
    End Sub

    Private Sub WriteResult(parobjResult As TSql.Result)
        If parobjResult.Table Is Nothing Then Return
        Dim objTable As DataTable = parobjResult.Table
        Dim bytTypes As New List(Of Byte())
        WriteBytes(&H81)
        WriteUShort(objTable.Columns.Count)
        For Each objColumn As DataColumn In objTable.Columns
            Dim bytType As Byte() = TdsValues.TypeInfoFor(objColumn)
            bytTypes.Add(bytType)
            WriteBytes(0, 0, 0, 0, 1, 0)
            WriteBytes(bytType)
            WriteBVarChar(objColumn.ColumnName)
        Next
        For Each objRow As DataRow In objTable.Rows
            WriteBytes(&HD1)
            For intColumn As Integer = 0 To objTable.Columns.Count - 1
                TdsValues.WriteValue(objOut, bytTypes(intColumn), objRow(intColumn))
            Next
        Next
    End Sub

#End Region

End Class

' Runs the statements of one request in a transaction of its own, or in a savepoint inside the
' caller's open transaction, so that a failed statement leaves that transaction usable, as SQL
' Server does, and cursors that procedures return stay open while the request reads them.
Public Class PgSavepoint
    Implements IDisposable

    Private ReadOnly objTransaction As NpgsqlTransaction
    Private ReadOnly objOwnTransaction As NpgsqlTransaction
    Private blnKeep As Boolean

    Public Sub New(parobjPg As NpgsqlConnection, parobjTransaction As NpgsqlTransaction)
        objTransaction = parobjTransaction
        ' A failure undoes every statement of the request, whereas SQL Server in autocommit mode
        ' keeps the statements that had already completed.
        If objTransaction Is Nothing Then objOwnTransaction = parobjPg.BeginTransaction() Else objTransaction.Save("request")
    End Sub

    Public Sub Keep()
        blnKeep = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If objOwnTransaction IsNot Nothing Then
            If blnKeep Then objOwnTransaction.Commit() Else objOwnTransaction.Rollback()
        ElseIf blnKeep Then
            objTransaction.Release("request")
        Else
            objTransaction.Rollback("request")
        End If
    End Sub

End Class
