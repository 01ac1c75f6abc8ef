' Part of the SQL Server stand-in: reads RPC parameter values and writes column and output values
' in the TDS type formats (TYPE_INFO followed by the value).
Public Module TdsValues

    Private ReadOnly datBase1900 As New DateTime(1900, 1, 1)
    Private ReadOnly objLatin As Encoding = Encoding.Latin1

    ' Reads TYPE_INFO and the value that follows it; parbytTypeInfo receives the TYPE_INFO bytes.
    Public Function ReadValue(parbytData As Byte(), ByRef parintPos As Integer, ByRef parbytTypeInfo As Byte()) As Object
        Dim intStart As Integer = parintPos
        Dim bytType As Byte = parbytData(parintPos)
        Dim intInfoLength As Integer
        Select Case bytType
            Case &H26, &H68, &H6D, &H6E, &H6F, &H24, &H29, &H2A, &H2B : intInfoLength = 2
            Case &H6A, &H6C : intInfoLength = 4
            Case &H28 : intInfoLength = 1
            Case &HE7, &HEF, &HA7, &HAF : intInfoLength = 8
            Case &HA5, &HAD : intInfoLength = 3
            Case Else : Throw New NotSupportedException("TDS type " & bytType)
        End Select
        parbytTypeInfo = parbytData.Skip(intStart).Take(intInfoLength).ToArray()
        parintPos += intInfoLength
        Dim bytValue As Byte()
        If (bytType = &HE7 OrElse bytType = &HEF OrElse bytType = &HA7 OrElse bytType = &HAF OrElse bytType = &HA5 OrElse bytType = &HAD) Then
            If BitConverter.ToUInt16(parbytTypeInfo, 1) = &HFFFF Then
                bytValue = ReadPlp(parbytData, parintPos)
            Else
                Dim intLength As Integer = BitConverter.ToUInt16(parbytData, parintPos)
                parintPos += 2
                If intLength = &HFFFF Then Return Nothing
                bytValue = parbytData.Skip(parintPos).Take(intLength).ToArray()
                parintPos += intLength
            End If
            If bytValue Is Nothing Then Return Nothing
            If bytType = &HA5 OrElse bytType = &HAD Then Return bytValue
            ' Varchar values (0xA7, 0xAF) are decoded as Latin-1 whatever collation their
            ' TYPE_INFO names, and WriteValue encodes them the same way; SQL Server uses the code
            ' page of that collation.
            Return If(bytType = &HE7 OrElse bytType = &HEF, Encoding.Unicode.GetString(bytValue), objLatin.GetString(bytValue))
        End If
        Dim intValueLength As Integer = parbytData(parintPos)
        parintPos += 1
        If intValueLength = 0 Then Return Nothing
        bytValue = parbytData.Skip(parintPos).Take(intValueLength).ToArray()
        parintPos += intValueLength
        Select Case bytType
            Case &H26
                Select Case intValueLength
                    Case 1 : Return CInt(bytValue(0))
                    Case 2 : Return CInt(BitConverter.ToInt16(bytValue, 0))
                    Case 4 : Return BitConverter.ToInt32(bytValue, 0)
                    Case Else : Return BitConverter.ToInt64(bytValue, 0)
                End Select
            Case &H68 : Return bytValue(0) <> 0
            Case &H6D : Return If(intValueLength = 4, CDbl(BitConverter.ToSingle(bytValue, 0)), BitConverter.ToDouble(bytValue, 0))
            Case &H6E
                If intValueLength = 4 Then Return BitConverter.ToInt32(bytValue, 0) / 10000D
                Return ((CLng(BitConverter.ToInt32(bytValue, 0)) << 32) Or BitConverter.ToUInt32(bytValue, 4)) / 10000D
            Case &H6F
                If intValueLength = 4 Then Return datBase1900.AddDays(BitConverter.ToUInt16(bytValue, 0)).AddMinutes(BitConverter.ToUInt16(bytValue, 2))
                Return datBase1900.AddDays(BitConverter.ToInt32(bytValue, 0)).AddMilliseconds(BitConverter.ToUInt32(bytValue, 4) * 10 / 3.0)
            Case &H6A, &H6C
                Dim objMagnitude As New BigInteger(bytValue.Skip(1).Concat({CByte(0)}).ToArray())
                Dim decValue As Decimal = CDec(objMagnitude.ToString()) / CDec(BigInteger.Pow(10, parbytTypeInfo(3)).ToString())
                Return If(bytValue(0) = 1, decValue, -decValue)
            Case &H24 : Return New Guid(bytValue)
            Case &H28 : Return New DateTime(1, 1, 1).AddDays(bytValue(0) + bytValue(1) * 256 + bytValue(2) * 65536)
            Case Else
                ' For datetimeoffset (0x2B) the two trailing bytes, where SQL Server puts the
                ' offset in minutes, are skipped, and the result is a plain DateTime without any
                ' offset.
                Dim intTimeLength As Integer = intValueLength - If(bytType = &H29, 0, 3) - If(bytType = &H2B, 2, 0)
                Dim lngTicks As Long = 0
                For intIndex As Integer = intTimeLength - 1 To 0 Step -1
                    lngTicks = lngTicks * 256 + bytValue(intIndex)
                Next
                Dim objTime As TimeSpan = TimeSpan.FromTicks(lngTicks * CLng(Math.Pow(10, 7 - parbytTypeInfo(1))))
                If bytType = &H29 Then Return objTime
                Dim intDays As Integer = bytValue(intTimeLength) + bytValue(intTimeLength + 1) * 256 + bytValue(intTimeLength + 2) * 65536
                Return New DateTime(1, 1, 1).AddDays(intDays).Add(objTime)
        End Select
    End Function

    Private Function ReadPlp(parbytData As Byte(), ByRef parintPos As Integer) As Byte()
        Dim lngTotal As ULong = BitConverter.ToUInt64(parbytData, parintPos)
        parintPos += 8
        If lngTotal = ULong.MaxValue Then Return Nothing
        Dim objValue As New MemoryStream()
        Do
            Dim intChunk As Integer = BitConverter.ToInt32(parbytData, parintPos)
            parintPos += 4
            If intChunk = 0 Then Exit Do
            objValue.Write(parbytData, parintPos, intChunk)
            parintPos += intChunk
        Loop
        Return objValue.ToArray()
    End Function

    ' TYPE_INFO for a result column, chosen from the column's .NET type.
    Public Function TypeInfoFor(parobjColumn As DataColumn) As Byte()
        ' Column types here follow the DataColumn's .NET type, not a declared SQL type: Byte and
        ' Int16 go out as a 4-byte int, Single as an 8-byte float, Decimal always with precision
        ' 38, and any other type but Byte() as nvarchar(max); SQL Server sends the column's
        ' declared type, such as a 1-byte int for tinyint.
        Select Case Type.GetTypeCode(parobjColumn.DataType)
            Case TypeCode.Boolean : Return {&H68, 1}
            Case TypeCode.Byte, TypeCode.Int16, TypeCode.Int32 : Return {&H26, 4}
            Case TypeCode.Int64 : Return {&H26, 8}
            Case TypeCode.Single, TypeCode.Double : Return {&H6D, 8}
            Case TypeCode.DateTime : Return {&H6F, 8}
            Case TypeCode.Decimal
                Dim intScale As Integer = 0
                For Each objRow As DataRow In parobjColumn.Table.Rows
                    If Not IsDBNull(objRow(parobjColumn)) Then intScale = Math.Max(intScale, (Decimal.GetBits(CDec(objRow(parobjColumn)))(3) >> 16) And &HFF)
                Next
                Return {&H6C, 17, 38, CByte(intScale)}
        End Select
        If parobjColumn.DataType Is GetType(Byte()) Then Return {&HA5, &HFF, &HFF}
        Return {&HE7, &HFF, &HFF, 9, 4, &HD0, 0, &H34}
    End Function

    ' Writes a value in the format of the given TYPE_INFO; DBNull or Nothing is written as null.
    Public Sub WriteValue(parobjOut As Stream, parbytTypeInfo As Byte(), parobjValue As Object)
        Dim blnNull As Boolean = parobjValue Is Nothing OrElse IsDBNull(parobjValue)
        Dim bytType As Byte = parbytTypeInfo(0)
        Dim bytValue As Byte() = Nothing
        Select Case bytType
            Case &HE7, &HEF, &HA7, &HAF, &HA5, &HAD
                If Not blnNull Then
                    If TypeOf parobjValue Is Byte() Then
                        bytValue = parobjValue
                    Else
                        Dim strValue As String = If(TypeOf parobjValue Is IFormattable, CType(parobjValue, IFormattable).ToString(Nothing, CultureInfo.InvariantCulture), parobjValue.ToString())
                        bytValue = If(bytType = &HE7 OrElse bytType = &HEF, Encoding.Unicode.GetBytes(strValue), objLatin.GetBytes(strValue))
                    End If
                End If
                If BitConverter.ToUInt16(parbytTypeInfo, 1) = &HFFFF Then
                    If blnNull Then parobjOut.Write(BitConverter.GetBytes(ULong.MaxValue)) : Return
                    parobjOut.Write(BitConverter.GetBytes(CULng(bytValue.Length)))
                    If bytValue.Length > 0 Then
                        parobjOut.Write(BitConverter.GetBytes(bytValue.Length))
                        parobjOut.Write(bytValue)
                    End If
                    parobjOut.Write(BitConverter.GetBytes(0))
                Else
                    If blnNull Then parobjOut.Write(BitConverter.GetBytes(UShort.MaxValue)) : Return
                    bytValue = bytValue.Take(BitConverter.ToUInt16(parbytTypeInfo, 1)).ToArray()
                    parobjOut.Write(BitConverter.GetBytes(CUShort(bytValue.Length)))
                    parobjOut.Write(bytValue)
                End If
                Return
        End Select
        If blnNull Then parobjOut.WriteByte(0) : Return
        Select Case bytType
            Case &H26
                Dim lngValue As Long = CLng(parobjValue)
                bytValue = BitConverter.GetBytes(lngValue).Take(parbytTypeInfo(1)).ToArray()
            Case &H68 : bytValue = {If(CBool(parobjValue), CByte(1), CByte(0))}
            Case &H6D : bytValue = If(parbytTypeInfo(1) = 4, BitConverter.GetBytes(CSng(parobjValue)), BitConverter.GetBytes(CDbl(parobjValue)))
            Case &H6E
                Dim lngMoney As Long = CLng(CDec(parobjValue) * 10000D)
                bytValue = If(parbytTypeInfo(1) = 4, BitConverter.GetBytes(CInt(lngMoney)), BitConverter.GetBytes(CInt(lngMoney >> 32)).Concat(BitConverter.GetBytes(CUInt(lngMoney And &HFFFFFFFFL))).ToArray())
            Case &H6F
                Dim datValue As DateTime = CDate(parobjValue)
                Dim intDays As Integer = (datValue.Date - datBase1900).Days
                If parbytTypeInfo(1) = 4 Then
                    bytValue = BitConverter.GetBytes(CUShort(intDays)).Concat(BitConverter.GetBytes(CUShort(datValue.TimeOfDay.TotalMinutes))).ToArray()
                Else
                    bytValue = BitConverter.GetBytes(intDays).Concat(BitConverter.GetBytes(CUInt(Math.Round(datValue.TimeOfDay.TotalMilliseconds * 3 / 10)))).ToArray()
                End If
            Case &H6A, &H6C
                Dim decValue As Decimal = CDec(parobjValue)
                Dim objMagnitude As BigInteger = BigInteger.Abs(New BigInteger(Math.Round(decValue * CDec(Math.Pow(10, parbytTypeInfo(3))))))
                Dim bytMagnitude As Byte() = objMagnitude.ToByteArray()
                ReDim Preserve bytMagnitude(parbytTypeInfo(1) - 2)
                bytValue = {If(decValue < 0, CByte(0), CByte(1))}.Concat(bytMagnitude).ToArray()
            Case &H24 : bytValue = CType(parobjValue, Guid).ToByteArray()
            Case &H28 : bytValue = BitConverter.GetBytes((CDate(parobjValue).Date - New DateTime(1, 1, 1)).Days).Take(3).ToArray()
            Case Else
                Dim datValue As DateTime = If(TypeOf parobjValue Is TimeSpan, New DateTime(1, 1, 1).Add(parobjValue), CDate(parobjValue))
                Dim intScale As Integer = parbytTypeInfo(1)
                Dim intTimeLength As Integer = If(intScale <= 2, 3, If(intScale <= 4, 4, 5))
                Dim lngTime As Long = datValue.TimeOfDay.Ticks \ CLng(Math.Pow(10, 7 - intScale))
                bytValue = BitConverter.GetBytes(lngTime).Take(intTimeLength).ToArray()
                If bytType <> &H29 Then bytValue = bytValue.Concat(BitConverter.GetBytes((datValue.Date - New DateTime(1, 1, 1)).Days).Take(3)).ToArray()
                ' Datetimeoffset values always go out with a zero offset, where SQL Server writes
                ' the value's own offset.
                If bytType = &H2B Then bytValue = bytValue.Concat({CByte(0), CByte(0)}).ToArray()
        End Select
        parobjOut.WriteByte(CByte(bytValue.Length))
        parobjOut.Write(bytValue)
    End Sub

End Module
