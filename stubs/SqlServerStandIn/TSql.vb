' Part of the SQL Server stand-in: splits a T-SQL batch into statements, keeps its Declare'd
' variables, turns Exec and RPC procedure calls into calls of PostgreSQL functions, and rewrites
' the T-SQL idioms ([names], WITH (NOLOCK), Top n, IsNull, GetDate, Convert, Cast types) into
' PostgreSQL. Values of variables and parameters are passed as parameters of the statement.
Public Class TSql

    Public Class Parameter
        Public Name As String
        Public IsOutput As Boolean
        Public Value As Object
        Public TypeInfo As Byte()
    End Class

    Public Class Result
        Public Table As DataTable
        Public RowCount As Long
    End Class

    Public Delegate Function QueryRunner(parstrSql As String, parobjParameters As Dictionary(Of String, Object)) As NpgsqlDataReader

    Private ReadOnly objQuery As QueryRunner
    Private ReadOnly objTypes As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"bit", "smallint"}, {"tinyint", "smallint"}, {"datetime", "timestamp"}, {"smalldatetime", "timestamp"},
        {"money", "numeric"}, {"nvarchar", "varchar"}, {"nchar", "char"}, {"float", "float8"}}

    Public Sub New(parobjQuery As QueryRunner)
        objQuery = parobjQuery
    End Sub

    ' Runs each statement of a batch; parameters (of sp_executesql) become its first variables.
    Public Function RunBatch(parstrBatch As String, Optional parobjParameters As List(Of Parameter) = Nothing) As List(Of Result)
        Dim objVariables As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        If parobjParameters IsNot Nothing Then
            For Each objParameter As Parameter In parobjParameters
                objVariables(objParameter.Name) = objParameter.Value
            Next
        End If
        Dim objResults As New List(Of Result)
        For Each strStatement As String In SplitBatch(parstrBatch)
            Dim objMatch As Match = Regex.Match(strStatement, "^\s*(declare|exec|execute)\s+(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If Not objMatch.Success AndAlso objResults.Count = 0 AndAlso Regex.IsMatch(strStatement, "^\s*(?!(select|insert|update|delete|with|create|drop|alter|set|begin|commit|rollback|truncate|values)\b)[\w\.\[\]]+(\s|$)", RegexOptions.IgnoreCase) Then
                ' A batch that starts with a procedure name executes it.
                objResults.Add(RunExec(strStatement, objVariables))
            ElseIf Not objMatch.Success Then
                objResults.Add(Execute(Rewrite(strStatement), objVariables, Nothing))
            ElseIf objMatch.Groups(1).Value.ToLower() = "declare" Then
                For Each objDeclared As Match In Regex.Matches(objMatch.Groups(2).Value, "@(\w+)")
                    ' Declare keeps only the names it finds: each @word after it, including one in
                    ' an initial value such as declare @n int = 5, becomes a null variable,
                    ' whereas SQL Server gives a declared variable its initial value.
                    objVariables(objDeclared.Groups(1).Value) = Nothing
                Next
            Else
                objResults.Add(RunExec(objMatch.Groups(2).Value, objVariables))
            End If
        Next
        If parobjParameters IsNot Nothing Then
            For Each objParameter As Parameter In parobjParameters.Where(Function(p) p.IsOutput)
                objParameter.Value = objVariables(objParameter.Name)
            Next
        End If
        Return objResults
    End Function

    ' A procedure called by RPC: its input parameters are named arguments of the function, and
    ' result columns named like its output parameters set those parameters.
    Public Function RunProcedure(parstrName As String, parobjParameters As List(Of Parameter)) As List(Of Result)
        Dim objVariables As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Dim objArguments As New List(Of String)
        Dim objOutputs As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each objParameter As Parameter In parobjParameters
            objVariables(objParameter.Name) = objParameter.Value
            If objParameter.IsOutput Then
                objOutputs(objParameter.Name) = objParameter.Name
            Else
                objArguments.Add(objParameter.Name & " => @" & objParameter.Name)
            End If
        Next
        Dim objResult As Result = Execute("select * from " & Rewrite(parstrName) & "(" & String.Join(", ", objArguments) & ")", objVariables, objOutputs)
        For Each objParameter As Parameter In parobjParameters.Where(Function(p) p.IsOutput)
            objParameter.Value = objVariables(objParameter.Name)
        Next
        Return New List(Of Result) From {objResult}
    End Function

    ' Exec name @Arg = value [Output], ... or Exec name value, ...: arguments that name a
    ' variable pass its value.
    Private Function RunExec(parstrCall As String, parobjVariables As Dictionary(Of String, Object)) As Result
        Dim objMatch As Match = Regex.Match(parstrCall, "^\s*([\w\.\[\]]+)\s*(.*)$", RegexOptions.Singleline)
        Dim objArguments As New List(Of String)
        Dim objOutputs As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each strArgument As String In SplitTopLevel(objMatch.Groups(2).Value, ","c)
            Dim objArgument As Match = Regex.Match(strArgument, "^\s*@(\w+)\s*=\s*(.*?)\s*(\b(output|out))?\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If Not objArgument.Success Then
                If strArgument.Trim() <> "" Then objArguments.Add(Rewrite(strArgument.Trim()))
            ElseIf objArgument.Groups(3).Success Then
                objOutputs(objArgument.Groups(1).Value) = objArgument.Groups(2).Value.TrimStart("@"c)
            Else
                objArguments.Add(objArgument.Groups(1).Value & " => " & Rewrite(objArgument.Groups(2).Value))
            End If
        Next
        Return Execute("select * from " & Rewrite(objMatch.Groups(1).Value) & "(" & String.Join(", ", objArguments) & ")", parobjVariables, objOutputs)
    End Function

    ' Runs one statement. Result columns named in parobjOutputs (argument -> variable) set the
    ' variable from the first row and leave the result set.
    Private Function Execute(parstrSql As String, parobjVariables As Dictionary(Of String, Object), parobjOutputs As Dictionary(Of String, String)) As Result
        Dim objParameters As New Dictionary(Of String, Object)
        For Each objUsed As Match In Regex.Matches(parstrSql, "@(\w+)")
            If parobjVariables.ContainsKey(objUsed.Groups(1).Value) Then objParameters(objUsed.Groups(1).Value.ToLower()) = parobjVariables(objUsed.Groups(1).Value)
        Next
        Dim objResult As New Result()
        Using objReader As NpgsqlDataReader = objQuery(Regex.Replace(parstrSql, "@(\w+)", Function(m) "@" & m.Groups(1).Value.ToLower()), objParameters)
            ' Only a result with one refcursor column is followed, so a call yields at most one
            ' result set, whereas a SQL Server procedure may return several.
            If objReader.FieldCount = 1 AndAlso objReader.GetDataTypeName(0) = "refcursor" AndAlso objReader.Read() Then
                ' A function that returns a cursor returns the result set the cursor reads.
                Dim strCursor As String = """" & objReader.GetString(0).Replace("""", """""") & """"
                objReader.Close()
                objResult = Execute("fetch all from " & strCursor, parobjVariables, parobjOutputs)
                objQuery("close " & strCursor, Nothing).Dispose()
                Return objResult
            End If
            If objReader.FieldCount = 0 Then
                objResult.RowCount = Math.Max(objReader.RecordsAffected, 0)
                Return objResult
            End If
            Dim objVoid As New HashSet(Of String)(Enumerable.Range(0, objReader.FieldCount).Where(Function(i) objReader.GetDataTypeName(i) = "void").Select(Function(i) objReader.GetName(i)))
            Dim objTable As New DataTable()
            objTable.Load(objReader)
            For Each objColumn As DataColumn In objTable.Columns.Cast(Of DataColumn).ToList()
                Dim strVariable As String = If(parobjOutputs Is Nothing, Nothing, parobjOutputs.FirstOrDefault(Function(p) p.Key.Equals(objColumn.ColumnName, StringComparison.OrdinalIgnoreCase)).Value)
                If strVariable IsNot Nothing Then
                    If objTable.Rows.Count > 0 Then parobjVariables(strVariable) = objTable.Rows(0)(objColumn)
                    objTable.Columns.Remove(objColumn)
                ElseIf objVoid.Contains(objColumn.ColumnName) Then
                    objTable.Columns.Remove(objColumn)
                End If
            Next
            objResult.RowCount = objTable.Rows.Count
            If objTable.Columns.Count > 0 Then objResult.Table = objTable
        End Using
        Return objResult
    End Function

#Region " Text "

    ' Statements end at ';' and before a top-level Declare, Exec or Execute, and, after an Exec
    ' or Declare, before the next Select.
    Public Function SplitBatch(parstrBatch As String) As List(Of String)
        Dim objStatements As New List(Of String)
        Dim objCurrent As New StringBuilder()
        Dim intDepth As Integer = 0
        Dim intIndex As Integer = 0
        While intIndex < parstrBatch.Length
            Dim chrValue As Char = parstrBatch(intIndex)
            If chrValue = "'"c Then
                Dim intEnd As Integer = LiteralEnd(parstrBatch, intIndex)
                objCurrent.Append(parstrBatch, intIndex, intEnd - intIndex)
                intIndex = intEnd
                Continue While
            End If
            If chrValue = "("c Then intDepth += 1
            If chrValue = ")"c Then intDepth -= 1
            If intDepth = 0 AndAlso (intIndex = 0 OrElse Not (Char.IsLetterOrDigit(parstrBatch(intIndex - 1)) OrElse parstrBatch(intIndex - 1) = "_"c OrElse parstrBatch(intIndex - 1) = "@"c)) Then
                Dim objWord As Match = Regex.Match(parstrBatch.Substring(intIndex), "^(declare|exec|execute|select)\b", RegexOptions.IgnoreCase)
                If objWord.Success AndAlso (objWord.Value.ToLower() <> "select" OrElse Regex.IsMatch(objCurrent.ToString(), "^\s*(declare|exec)", RegexOptions.IgnoreCase)) Then
                    AddStatement(objStatements, objCurrent)
                End If
            End If
            If chrValue = ";"c AndAlso intDepth = 0 Then
                AddStatement(objStatements, objCurrent)
            Else
                objCurrent.Append(chrValue)
            End If
            intIndex += 1
        End While
        AddStatement(objStatements, objCurrent)
        Return objStatements
    End Function

    Private Shared Sub AddStatement(parobjStatements As List(Of String), parobjCurrent As StringBuilder)
        If parobjCurrent.ToString().Trim() <> "" Then parobjStatements.Add(parobjCurrent.ToString().Trim())
        parobjCurrent.Clear()
    End Sub

    ' Index just past the string literal that starts at parintStart ('' inside it is a quote).
    Private Shared Function LiteralEnd(parstrText As String, parintStart As Integer) As Integer
        Dim intIndex As Integer = parstrText.IndexOf("'"c, parintStart + 1)
        While intIndex >= 0 AndAlso intIndex + 1 < parstrText.Length AndAlso parstrText(intIndex + 1) = "'"c
            intIndex = parstrText.IndexOf("'"c, intIndex + 2)
        End While
        Return If(intIndex < 0, parstrText.Length, intIndex + 1)
    End Function

    Private Shared Function SplitTopLevel(parstrText As String, parchrSeparator As Char) As List(Of String)
        Dim objParts As New List(Of String)
        Dim intDepth As Integer = 0
        Dim intStart As Integer = 0
        Dim intIndex As Integer = 0
        While intIndex < parstrText.Length
            Dim chrValue As Char = parstrText(intIndex)
            If chrValue = "'"c Then intIndex = LiteralEnd(parstrText, intIndex) : Continue While
            If chrValue = "("c Then intDepth += 1
            If chrValue = ")"c Then intDepth -= 1
            If chrValue = parchrSeparator AndAlso intDepth = 0 Then
                objParts.Add(parstrText.Substring(intStart, intIndex - intStart))
                intStart = intIndex + 1
            End If
            intIndex += 1
        End While
        objParts.Add(parstrText.Substring(intStart))
        Return objParts
    End Function

    ' Rewrites the T-SQL idioms outside string literals.
    Public Function Rewrite(parstrSql As String) As String
        Dim objText As New StringBuilder()
        Dim intIndex As Integer = 0
        While intIndex < parstrSql.Length
            Dim intQuote As Integer = parstrSql.IndexOf("'"c, intIndex)
            If intQuote < 0 Then intQuote = parstrSql.Length
            objText.Append(RewriteCode(parstrSql.Substring(intIndex, intQuote - intIndex)))
            If intQuote < parstrSql.Length Then
                Dim intEnd As Integer = LiteralEnd(parstrSql, intQuote)
                objText.Append(parstrSql, intQuote, intEnd - intQuote)
                intQuote = intEnd
            End If
            intIndex = intQuote
        End While
        Dim strSql As String = RewriteConvert(objText.ToString())
        ' Top is rewritten only at the very start of a statement, so a Top inside a subquery or
        ' after Insert reaches PostgreSQL as it stands, unlike SQL Server, which accepts it there.
        Dim objTop As Match = Regex.Match(strSql, "^(\s*select\s+(distinct\s+)?)top\s*\(?\s*(\d+)\s*\)?", RegexOptions.IgnoreCase)
        If objTop.Success Then strSql = objTop.Groups(1).Value & strSql.Substring(objTop.Length) & " limit " & objTop.Groups(3).Value
        Return strSql
    End Function

    Private Function RewriteCode(parstrCode As String) As String
        Dim strCode As String = Regex.Replace(parstrCode, "\[([^\]]*)\]", "$1")
        strCode = Regex.Replace(strCode, "(\bwith\s*)?\(\s*nolock\s*\)", "", RegexOptions.IgnoreCase)
        strCode = Regex.Replace(strCode, "\bisnull\s*\(", "coalesce(", RegexOptions.IgnoreCase)
        ' localtimestamp in PostgreSQL is the start time of the current transaction, and each
        ' request runs in one transaction, so every statement of a request sees the same time,
        ' while SQL Server reads the clock again for each statement.
        strCode = Regex.Replace(strCode, "\bgetdate\s*\(\s*\)", "localtimestamp", RegexOptions.IgnoreCase)
        Return Regex.Replace(strCode, "\b(as\s+)(\w+)(?=\s*(\(\s*\d+\s*(,\s*\d+\s*)?\))?\s*\))", Function(m) m.Groups(1).Value & MapType(m.Groups(2).Value), RegexOptions.IgnoreCase)
    End Function

    Private Function MapType(parstrType As String) As String
        Return If(objTypes.ContainsKey(parstrType), objTypes(parstrType), parstrType)
    End Function

    ' Convert(type, expression[, style]) becomes a cast, or to_char for the date styles.
    Private Function RewriteConvert(parstrSql As String) As String
        Dim objMatch As Match = Regex.Match(parstrSql, "\bconvert\s*\(", RegexOptions.IgnoreCase)
        While objMatch.Success
            Dim intOpen As Integer = objMatch.Index + objMatch.Length - 1
            Dim intClose As Integer = intOpen
            Dim intDepth As Integer = 0
            Do
                If parstrSql(intClose) = "'"c Then intClose = LiteralEnd(parstrSql, intClose) : Continue Do
                If parstrSql(intClose) = "("c Then intDepth += 1
                If parstrSql(intClose) = ")"c Then intDepth -= 1
                If intDepth = 0 Then Exit Do
                intClose += 1
            Loop
            Dim objArguments As List(Of String) = SplitTopLevel(parstrSql.Substring(intOpen + 1, intClose - intOpen - 1), ","c)
            Dim strType As String = objArguments(0).Trim()
            Dim objType As Match = Regex.Match(strType, "^(\w+)(.*)$", RegexOptions.Singleline)
            strType = MapType(objType.Groups(1).Value) & objType.Groups(2).Value
            Dim strFormat As String = Nothing
            ' Only styles 101, 103, 106 and 112 become formats; any other style is dropped and the
            ' value is plainly cast, while SQL Server knows many more styles.
            If objArguments.Count > 2 Then
                Select Case objArguments(2).Trim()
                    Case "101" : strFormat = "MM/DD/YYYY"
                    Case "103" : strFormat = "DD/MM/YYYY"
                    Case "106" : strFormat = "DD Mon YYYY"
                    Case "112" : strFormat = "YYYYMMDD"
                End Select
            End If
            Dim strReplacement As String = If(strFormat Is Nothing, "cast(" & objArguments(1) & " as " & strType & ")", "cast(to_char(" & objArguments(1) & ", '" & strFormat & "') as " & strType & ")")
            parstrSql = parstrSql.Substring(0, objMatch.Index) & strReplacement & parstrSql.Substring(intClose + 1)
            objMatch = Regex.Match(parstrSql, "\bconvert\s*\(", RegexOptions.IgnoreCase)
        End While
        Return parstrSql
    End Function

#End Region

End Class
