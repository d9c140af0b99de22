' Stand-in for SQL Server: the engine behind the TDS server. Each database is the SQLite file
' <datafolder>/<DbName>.db; the T-SQL that clients and scripts send is translated to SQLite here.
' Declared SQL Server column types are kept as SQLite declared types (SS_INT, SS_BIT_INT,
' SS_DATETIME_TEXT, SS_MONEY_REAL, SS_NVARCHAR, SS_NTEXT) that
' Mono.Data.Sqlite does not convert; DATETIME columns hold 'yyyy-MM-dd HH:mm:ss.fff' text,
' normalised by triggers calling normdt().
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace SqlServerStandIn

    Friend Enum TokKind
        Word
        QIdent
        Str
        Num
        Var
        Op
        Raw
    End Enum

    Friend Class Tok
        Public Kind As TokKind
        Public Text As String

        Public Sub New(ByVal k As TokKind, ByVal s As String)
            Kind = k
            Text = s
        End Sub

        Public Function IsWord(ByVal ParamArray astrWords() As String) As Boolean
            If Kind <> TokKind.Word Then Return False
            For Each strWord As String In astrWords
                If String.Equals(Text, strWord, StringComparison.OrdinalIgnoreCase) Then Return True
            Next
            Return False
        End Function

        Public Function IsOp(ByVal s As String) As Boolean
            Return Kind = TokKind.Op AndAlso Text = s
        End Function

        Public Function IsName() As Boolean
            Return Kind = TokKind.Word OrElse Kind = TokKind.QIdent
        End Function

        Public Function NameIs(ByVal s As String) As Boolean
            Return IsName() AndAlso String.Equals(Text, s, StringComparison.OrdinalIgnoreCase)
        End Function

        Public Function ToSql() As String
            Select Case Kind
                Case TokKind.QIdent : Return """" & Text.Replace("""", """""") & """"
                Case TokKind.Str : Return "'" & Text.Replace("'", "''") & "'"
                Case Else : Return Text
            End Select
        End Function
    End Class

    Friend Enum ColKind
        Int4
        Int8
        Bit
        Float
        DateTime
        Dec
        NVarchar
    End Enum

    Friend Class ColumnInfo
        Public Name As String = ""
        Public Kind As ColKind = ColKind.NVarchar
        Public Scale As Integer
        Public IsMax As Boolean
    End Class

    Friend Class StatementResult
        Public Columns As List(Of ColumnInfo)
        Public Rows As List(Of Object())        ' values coerced to their column kind; Nothing is NULL
        Public Count As Long = -1               ' -1: no row count to report
        Public CurCmd As Integer
    End Class

    Friend Class SqlFailure
        Inherits Exception
        Public Number As Integer

        Public Sub New(ByVal intNumber As Integer, ByVal strMessage As String)
            MyBase.New(strMessage)
            Number = intNumber
        End Sub
    End Class

    Friend Class SessionContext
        Public CurrentDb As String = "master"
        Public LastIdentity As Object = DBNull.Value
    End Class

    Friend Class ProcArg
        Public Name As String = ""
        Public Value As Object
        Public IsOutput As Boolean
        Public Column As New ColumnInfo
    End Class

    ' normdt(x): a date text in any form the library writes becomes 'yyyy-MM-dd HH:mm:ss.fff'.
    <SqliteFunction(Name:="normdt", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Friend Class NormDtFunction
        Inherits SqliteFunction

        Public Overrides Function Invoke(ByVal args() As Object) As Object
            Dim dat As DateTime
            If TypeOf args(0) Is String AndAlso SqlEngine.ParseDate(CStr(args(0)), dat) Then Return SqlEngine.FormatDate(dat)
            Return args(0)
        End Function
    End Class

    Friend Class SqlEngine
        ''' <summary>
        ''' Every entry point holds this one lock for its whole run, so batches from all sessions
        ''' execute one at a time, where SQL Server runs sessions side by side.
        ''' </summary>
        Friend ReadOnly Lock As New Object
        Private ReadOnly _strFolder As String
        Private ReadOnly _dicConns As New Dictionary(Of String, SqliteConnection)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly _dicAttached As New Dictionary(Of SqliteConnection, HashSet(Of String))
        Private Shared _blnRegistered As Boolean
        Private Const DateLiteral As String = "^\d{4}[-/]\d{1,2}[-/]\d{1,2}( \d{1,2}:\d{2}(:\d{2}(\.\d+)?)?( ?[AP]M)?)?$"
        Private Shared ReadOnly _astrStarters() As String = {"SELECT", "INSERT", "UPDATE", "DELETE", "CREATE", "SET", "BACKUP", "RESTORE"}
        Private Shared ReadOnly _astrDateFormats() As String = {"yyyy-MM-dd HH:mm:ss.fff", "yyyy-MM-dd HH:mm:ss", "yyyy/MM/dd hh:mm:ss tt", "yyyy/MM/dd HH:mm:ss", "yyyy-MM-dd hh:mm:ss tt", "yyyy/MM/dd h:mm:ss tt", "yyyy-MM-dd HH:mm:ss.FFFFFFF", "yyyy-MM-ddTHH:mm:ss", "yyyy-MM-ddTHH:mm:ss.FFFFFFF", "yyyy-MM-dd HH:mm", "yyyy/MM/dd HH:mm", "yyyy-MM-dd", "yyyy/MM/dd", "yyyyMMdd"}

        Public Sub New(ByVal strFolder As String)
            _strFolder = Path.GetFullPath(strFolder)
            SyncLock GetType(SqlEngine)
                If Not _blnRegistered Then
                    SqliteFunction.RegisterFunction(GetType(NormDtFunction))
                    _blnRegistered = True
                End If
            End SyncLock
        End Sub

#Region "Dates and values"
        Friend Shared Function ParseDate(ByVal s As String, ByRef dat As DateTime) As Boolean
            s = s.Trim()
            If DateTime.TryParseExact(s, _astrDateFormats, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, dat) Then Return True
            If Not Regex.IsMatch(s, "^\d{1,4}[-/.]\d{1,2}[-/.]\d{1,4}") Then Return False
            Return DateTime.TryParse(s, CultureInfo.CurrentCulture, DateTimeStyles.None, dat) OrElse DateTime.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.None, dat)
        End Function

        Friend Shared Function FormatDate(ByVal dat As DateTime) As String
            Return dat.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
        End Function

        ' A value as SQLite stores it.
        Private Shared Function ToSqlite(ByVal v As Object) As Object
            If v Is Nothing OrElse IsDBNull(v) Then Return DBNull.Value
            If TypeOf v Is DateTime Then Return FormatDate(CDate(v))
            If TypeOf v Is Boolean Then Return If(CBool(v), 1L, 0L)
            If TypeOf v Is Decimal OrElse TypeOf v Is Single Then Return Convert.ToDouble(v)
            If TypeOf v Is Integer OrElse TypeOf v Is Short OrElse TypeOf v Is Byte Then Return Convert.ToInt64(v)
            If TypeOf v Is Guid Then Return v.ToString()
            Return v
        End Function

        ' A stored value as the .NET value sent for a column of this kind; Nothing is NULL.
        Friend Shared Function Coerce(ByVal col As ColumnInfo, ByVal v As Object) As Object
            If v Is Nothing OrElse IsDBNull(v) Then Return Nothing
            Try
                Select Case col.Kind
                    Case ColKind.Int4 : Return Convert.ToInt32(v, CultureInfo.InvariantCulture)
                    Case ColKind.Int8 : Return Convert.ToInt64(v, CultureInfo.InvariantCulture)
                    Case ColKind.Float : Return Convert.ToDouble(v, CultureInfo.InvariantCulture)
                    Case ColKind.Dec : Return Math.Round(Convert.ToDecimal(v, CultureInfo.InvariantCulture), col.Scale)
                    Case ColKind.Bit
                        If TypeOf v Is String Then Return CStr(v) = "1" OrElse String.Equals(CStr(v), "true", StringComparison.OrdinalIgnoreCase)
                        Return Convert.ToDouble(v) <> 0
                    Case ColKind.DateTime
                        If TypeOf v Is DateTime Then Return v
                        Dim dat As DateTime
                        If ParseDate(Convert.ToString(v, CultureInfo.InvariantCulture), dat) Then Return dat
                        Return Nothing
                    Case Else
                        If TypeOf v Is Double Then Return CDbl(v).ToString("R", CultureInfo.InvariantCulture)
                        If TypeOf v Is Byte() Then Return Encoding.UTF8.GetString(CType(v, Byte()))
                        If TypeOf v Is DateTime Then Return FormatDate(CDate(v))
                        Return Convert.ToString(v, CultureInfo.InvariantCulture)
                End Select
            Catch
                ' A stored value that won't convert to the column's kind is sent as NULL; SQLite
                ' keeps whatever was written, while SQL Server would have refused such a value
                ' with a conversion error when it was stored.
                Return Nothing
            End Try
        End Function

        Private Shared Function KindFromDecl(ByVal strDecl As String, ByVal col As ColumnInfo) As Boolean
            Dim d As String = If(strDecl, "").ToUpperInvariant()
            If d = "SS_INT" OrElse d = "INTEGER" Then
                col.Kind = ColKind.Int4
            ElseIf d = "SS_BIT_INT" Then
                col.Kind = ColKind.Bit
            ElseIf d = "SS_DATETIME_TEXT" Then
                col.Kind = ColKind.DateTime
            ElseIf d = "SS_MONEY_REAL" Then
                col.Kind = ColKind.Dec : col.Scale = 4
            ElseIf d = "SS_NVARCHAR" OrElse d = "SS_NTEXT" Then
                col.Kind = ColKind.NVarchar : col.IsMax = (d = "SS_NTEXT")
            Else
                Return False
            End If
            Return True
        End Function

        ' An expression column takes its type from the values it holds.
        Private Shared Sub KindFromValues(ByVal lstRows As List(Of Object()), ByVal j As Integer, ByVal col As ColumnInfo)
            Dim blnStr, blnDbl, blnBig As Boolean
            For Each aobjRow As Object() In lstRows
                Dim v As Object = aobjRow(j)
                If TypeOf v Is String OrElse TypeOf v Is Byte() Then
                    blnStr = True
                ElseIf TypeOf v Is Double Then
                    blnDbl = True
                ElseIf TypeOf v Is Long AndAlso (CLng(v) > Integer.MaxValue OrElse CLng(v) < Integer.MinValue) Then
                    blnBig = True
                End If
            Next
            col.Kind = If(blnStr, ColKind.NVarchar, If(blnDbl, ColKind.Float, If(blnBig, ColKind.Int8, ColKind.Int4)))
        End Sub
#End Region

#Region "Database files"
        Friend Function DbFile(ByVal strDb As String) As String
            For Each strFile As String In Directory.GetFiles(_strFolder, "*.db")
                If String.Equals(Path.GetFileNameWithoutExtension(strFile), strDb, StringComparison.OrdinalIgnoreCase) Then Return strFile
            Next
            Return Path.Combine(_strFolder, strDb & ".db")
        End Function

        Friend Function DbExists(ByVal strDb As String) As Boolean
            Return File.Exists(DbFile(strDb)) OrElse String.Equals(strDb, "master", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(strDb, "msdb", StringComparison.OrdinalIgnoreCase)
        End Function

        Friend Function CanonicalName(ByVal strDb As String) As String
            Return Path.GetFileNameWithoutExtension(DbFile(strDb))
        End Function

        ' The cached connection to a database; opening it creates the file.
        Private Function Conn(ByVal strDb As String) As SqliteConnection
            Dim cn As SqliteConnection = Nothing
            If _dicConns.TryGetValue(strDb, cn) Then Return cn
            cn = New SqliteConnection("Data Source=" & DbFile(strDb) & ";Version=3")
            cn.Open()
            Exec(cn, "CREATE TABLE IF NOT EXISTS __procs (name TEXT PRIMARY KEY COLLATE NOCASE, params TEXT, body TEXT)")
            _dicConns(strDb) = cn
            _dicAttached(cn) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Return cn
        End Function

        Private Sub Attach(ByVal cn As SqliteConnection, ByVal strDb As String)
            If _dicAttached(cn).Contains(strDb) Then Return
            If Not DbExists(strDb) Then Throw New SqlFailure(911, "Database '" & strDb & "' does not exist. Make sure that the name is entered correctly.")
            Conn(strDb)
            Exec(cn, "ATTACH DATABASE '" & DbFile(strDb).Replace("'", "''") & "' AS """ & strDb & """")
            _dicAttached(cn).Add(strDb)
        End Sub

        Friend Sub CloseAll()
            SyncLock Lock
                For Each cn As SqliteConnection In _dicConns.Values
                    cn.Close()
                    cn.Dispose()
                Next
                _dicConns.Clear()
                _dicAttached.Clear()
            End SyncLock
        End Sub

        Private Shared Sub Exec(ByVal cn As SqliteConnection, ByVal strSql As String)
            Using cmd As New SqliteCommand(strSql, cn)
                cmd.ExecuteNonQuery()
            End Using
        End Sub
#End Region

#Region "Entry points"
        ' Runs a script file's text: batches split on lines holding only GO.
        Friend Sub RunScript(ByVal strDb As String, ByVal strText As String)
            SyncLock Lock
                Conn(strDb)
                Dim ctx As New SessionContext
                ctx.CurrentDb = CanonicalName(strDb)
                For Each strBatch As String In Regex.Split(strText, "^\s*GO\s*;?\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                    If strBatch.Trim() = "" Then Continue For
                    Try
                        RunTokens(ctx, Tokenize(strBatch), New Dictionary(Of String, Object), New List(Of StatementResult))
                    Catch ex As SqlFailure
                        Throw New ApplicationException("Script batch failed in " & ctx.CurrentDb & ": " & ex.Message & vbCrLf & strBatch, ex)
                    End Try
                Next
            End SyncLock
        End Sub

        Friend Sub ExecuteBatch(ByVal ctx As SessionContext, ByVal strSql As String, ByVal results As List(Of StatementResult))
            SyncLock Lock
                RunTokens(ctx, Tokenize(strSql), New Dictionary(Of String, Object), results)
            End SyncLock
        End Sub

        ' sp_executesql: the statement, its parameter declarations, then the parameters.
        Friend Sub ExecuteSql(ByVal ctx As SessionContext, ByVal args As List(Of ProcArg), ByVal results As List(Of StatementResult))
            ' The declarations in args(1) are never read, so each parameter keeps the .NET type it
            ' arrived with and is not converted to its declared type as SQL Server does; only
            ' args(2) onward become variables.
            SyncLock Lock
                If args.Count = 0 Then Throw New SqlFailure(201, "Procedure or function 'sp_executesql' expects parameter '@statement', which was not supplied.")
                Dim dicVars As New Dictionary(Of String, Object)
                For i As Integer = 2 To args.Count - 1
                    dicVars(args(i).Name.ToLowerInvariant()) = If(args(i).Value, DBNull.Value)
                Next
                RunTokens(ctx, Tokenize(Convert.ToString(args(0).Value)), dicVars, results)
                For i As Integer = 2 To args.Count - 1
                    If args(i).IsOutput Then args(i).Value = dicVars(args(i).Name.ToLowerInvariant())
                Next
            End SyncLock
        End Sub

        Friend Sub CallProcedure(ByVal ctx As SessionContext, ByVal strName As String, ByVal args As List(Of ProcArg), ByVal results As List(Of StatementResult))
            SyncLock Lock
                Dim strParams As String = Nothing, strBody As String = Nothing
                Using cmd As New SqliteCommand("SELECT params, body FROM __procs WHERE name = @n", Conn(ctx.CurrentDb))
                    cmd.Parameters.AddWithValue("@n", strName)
                    Using rdr As SqliteDataReader = cmd.ExecuteReader()
                        If rdr.Read() Then
                            strParams = Convert.ToString(rdr.GetValue(0))
                            strBody = Convert.ToString(rdr.GetValue(1))
                        End If
                    End Using
                End Using
                If strBody Is Nothing Then Throw New SqlFailure(2812, "Could not find stored procedure '" & strName & "'.")
                Dim lstDecls As List(Of List(Of Tok)) = SplitCommas(Tokenize(strParams), 0, -1)
                ' Each declared parameter starts as NULL: a default written after '=' in the
                ' declaration is never applied, and leaving out a parameter raises nothing, where
                ' SQL Server uses the default or fails with error 201.
                Dim dicVars As New Dictionary(Of String, Object)
                For Each lstDecl As List(Of Tok) In lstDecls
                    dicVars(lstDecl(0).Text) = DBNull.Value
                Next
                Dim lstKeys As New List(Of String)
                For i As Integer = 0 To args.Count - 1
                    Dim strKey As String = If(args(i).Name = "", If(i < lstDecls.Count, lstDecls(i)(0).Text, ""), args(i).Name.ToLowerInvariant())
                    If Not dicVars.ContainsKey(strKey) Then Throw New SqlFailure(8144, "Procedure or function " & strName & " has too many arguments specified.")
                    If args(i).Value IsNot Nothing OrElse Not args(i).IsOutput Then dicVars(strKey) = If(args(i).Value, DBNull.Value)
                    lstKeys.Add(strKey)
                Next
                RunTokens(ctx, Tokenize(strBody), dicVars, results)
                For i As Integer = 0 To args.Count - 1
                    If args(i).IsOutput Then args(i).Value = dicVars(lstKeys(i))
                Next
            End SyncLock
        End Sub
#End Region

#Region "Tokens"
        Private Shared Function IsWordChar(ByVal c As Char) As Boolean
            Return Char.IsLetterOrDigit(c) OrElse c = "_"c OrElse c = "#"c OrElse c = "$"c
        End Function

        Friend Shared Function Tokenize(ByVal s As String) As List(Of Tok)
            Dim lst As New List(Of Tok)
            Dim i As Integer = 0, n As Integer = s.Length
            Do While i < n
                Dim c As Char = s(i)
                If Char.IsWhiteSpace(c) Then
                    i += 1
                ElseIf c = "-"c AndAlso i + 1 < n AndAlso s(i + 1) = "-"c Then
                    Do While i < n AndAlso s(i) <> ControlChars.Lf
                        i += 1
                    Loop
                ElseIf c = "/"c AndAlso i + 1 < n AndAlso s(i + 1) = "*"c Then
                    Dim intEnd As Integer = s.IndexOf("*/", i + 2)
                    i = If(intEnd < 0, n, intEnd + 2)
                ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso i + 1 < n AndAlso s(i + 1) = "'"c) _
                       OrElse c = "["c OrElse c = """"c Then
                    If c = "N"c OrElse c = "n"c Then i += 1
                    Dim chrClose As Char = If(s(i) = "["c, "]"c, s(i))
                    Dim sb As New StringBuilder
                    i += 1
                    Do While i < n
                        If s(i) = chrClose Then
                            If i + 1 < n AndAlso s(i + 1) = chrClose Then
                                sb.Append(chrClose)
                                i += 2
                                Continue Do
                            End If
                            Exit Do
                        End If
                        sb.Append(s(i))
                        i += 1
                    Loop
                    i += 1
                    lst.Add(New Tok(If(chrClose = "'"c, TokKind.Str, TokKind.QIdent), sb.ToString()))
                ElseIf c = "@"c Then
                    Dim j As Integer = i + 1
                    Do While j < n AndAlso (s(j) = "@"c OrElse IsWordChar(s(j)))
                        j += 1
                    Loop
                    lst.Add(New Tok(TokKind.Var, s.Substring(i, j - i).ToLowerInvariant()))
                    i = j
                ElseIf Char.IsLetter(c) OrElse c = "_"c OrElse c = "#"c Then
                    Dim j As Integer = i
                    Do While j < n AndAlso IsWordChar(s(j))
                        j += 1
                    Loop
                    lst.Add(New Tok(TokKind.Word, s.Substring(i, j - i)))
                    i = j
                ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso i + 1 < n AndAlso Char.IsDigit(s(i + 1))) Then
                    Dim j As Integer = i
                    Do While j < n AndAlso (Char.IsDigit(s(j)) OrElse s(j) = "."c)
                        j += 1
                    Loop
                    If j + 1 < n AndAlso (s(j) = "e"c OrElse s(j) = "E"c) AndAlso (Char.IsDigit(s(j + 1)) OrElse s(j + 1) = "-"c OrElse s(j + 1) = "+"c) Then
                        j += 2
                        Do While j < n AndAlso Char.IsDigit(s(j))
                            j += 1
                        Loop
                    End If
                    lst.Add(New Tok(TokKind.Num, s.Substring(i, j - i)))
                    i = j
                Else
                    Dim strTwo As String = If(i + 1 < n, s.Substring(i, 2), "")
                    If strTwo = "<>" OrElse strTwo = "!=" OrElse strTwo = "<=" OrElse strTwo = ">=" OrElse strTwo = "||" Then
                        lst.Add(New Tok(TokKind.Op, strTwo))
                        i += 2
                    Else
                        lst.Add(New Tok(TokKind.Op, c.ToString()))
                        i += 1
                    End If
                End If
            Loop
            Return lst
        End Function

        Friend Shared Function JoinSql(ByVal lst As List(Of Tok)) As String
            Dim sb As New StringBuilder
            For i As Integer = 0 To lst.Count - 1
                If i > 0 Then
                    Dim p As Tok = lst(i - 1), c As Tok = lst(i)
                    If Not (p.IsOp(".") OrElse c.IsOp(".") OrElse c.IsOp(",") OrElse c.IsOp(")") OrElse p.IsOp("(") OrElse (c.IsOp("(") AndAlso p.Kind = TokKind.Word)) Then sb.Append(" "c)
                End If
                sb.Append(lst(i).ToSql())
            Next
            Return sb.ToString()
        End Function

        Private Shared Function MatchParen(ByVal lst As List(Of Tok), ByVal i As Integer) As Integer
            Dim d As Integer = 0
            For j As Integer = i To lst.Count - 1
                If lst(j).IsOp("(") Then d += 1
                If lst(j).IsOp(")") Then
                    d -= 1
                    If d = 0 Then Return j
                End If
            Next
            Return lst.Count - 1
        End Function

        ' Splits lst(intFrom..intTo-1) at commas outside parentheses (intTo -1: to the end).
        Private Shared Function SplitCommas(ByVal lst As List(Of Tok), ByVal intFrom As Integer, ByVal intTo As Integer) As List(Of List(Of Tok))
            If intTo < 0 Then intTo = lst.Count
            Dim lstOut As New List(Of List(Of Tok)), cur As New List(Of Tok)
            Dim d As Integer = 0
            For i As Integer = intFrom To intTo - 1
                If lst(i).IsOp("(") Then d += 1
                If lst(i).IsOp(")") Then d -= 1
                If d = 0 AndAlso lst(i).IsOp(",") Then
                    lstOut.Add(cur)
                    cur = New List(Of Tok)
                Else
                    cur.Add(lst(i))
                End If
            Next
            If cur.Count > 0 Then lstOut.Add(cur)
            Return lstOut
        End Function

        ' T-SQL statements need no semicolons: a new one starts at a statement keyword outside
        ' parentheses unless that keyword belongs to the statement in progress.
        Private Shared Function SplitStatements(ByVal lst As List(Of Tok)) As List(Of List(Of Tok))
            Dim lstOut As New List(Of List(Of Tok)), cur As New List(Of Tok)
            Dim d As Integer = 0
            Dim blnSetSeen, blnBodySeen As Boolean
            For Each tk As Tok In lst
                If cur.Count >= 2 AndAlso cur(0).IsWord("CREATE") AndAlso cur(1).IsWord("PROC", "PROCEDURE") Then
                    cur.Add(tk)
                    Continue For
                End If
                If tk.IsOp("(") Then d += 1
                If tk.IsOp(")") Then d -= 1
                If d = 0 AndAlso tk.IsOp(";") Then
                    If cur.Count > 0 Then lstOut.Add(cur)
                    cur = New List(Of Tok)
                    blnSetSeen = False : blnBodySeen = False
                    Continue For
                End If
                If d = 0 AndAlso cur.Count > 0 AndAlso tk.IsWord(_astrStarters) Then
                    Dim p As Tok = cur(cur.Count - 1)
                    Dim blnSame As Boolean = p.IsWord("ON", "UNION", "ALL", "EXCEPT", "INTERSECT", "AS") _
                        OrElse (tk.IsWord("SELECT") AndAlso cur(0).IsWord("INSERT") AndAlso Not blnBodySeen) _
                        OrElse (tk.IsWord("SET") AndAlso cur(0).IsWord("UPDATE") AndAlso Not blnSetSeen)
                    If Not blnSame Then
                        lstOut.Add(cur)
                        cur = New List(Of Tok)
                        blnSetSeen = False : blnBodySeen = False
                    End If
                End If
                If d = 0 AndAlso tk.IsWord("SET") Then blnSetSeen = True
                If d = 0 AndAlso tk.IsWord("SELECT", "VALUES") Then blnBodySeen = True
                cur.Add(tk)
            Next
            If cur.Count > 0 Then lstOut.Add(cur)
            Return lstOut
        End Function
#End Region

#Region "Translation"
        ' dbo. and db.dbo. qualifiers, @@IDENTITY, date literals, TOP 100 PERCENT, OUTPUT, nested joins.
        Private Function Rewrite(ByVal lst As List(Of Tok), ByVal ctx As SessionContext, ByVal lstAttach As List(Of String)) As List(Of Tok)
            Dim o As New List(Of Tok)
            Dim dat As DateTime
            Dim i As Integer = 0
            Do While i < lst.Count
                Dim tk As Tok = lst(i)
                If tk.IsName() AndAlso i + 1 < lst.Count AndAlso lst(i + 1).IsOp(".") Then
                    If tk.NameIs("dbo") Then
                        i += 2
                        Continue Do
                    End If
                    Dim intSkip As Integer = 0
                    If i + 3 < lst.Count AndAlso lst(i + 2).NameIs("dbo") AndAlso lst(i + 3).IsOp(".") Then intSkip = 4
                    If i + 2 < lst.Count AndAlso lst(i + 2).IsOp(".") Then intSkip = 3
                    If intSkip > 0 Then
                        If Not String.Equals(tk.Text, ctx.CurrentDb, StringComparison.OrdinalIgnoreCase) Then
                            o.Add(New Tok(TokKind.QIdent, tk.Text))
                            o.Add(lst(i + 1))
                            If Not lstAttach.Contains(tk.Text) Then lstAttach.Add(tk.Text)
                        End If
                        i += intSkip
                        Continue Do
                    End If
                End If
                If tk.Text = "@@identity" Then
                    o.Add(New Tok(TokKind.Raw, If(IsDBNull(ctx.LastIdentity), "NULL", Convert.ToString(ctx.LastIdentity))))
                ElseIf tk.Kind = TokKind.Str AndAlso Regex.IsMatch(tk.Text, DateLiteral) AndAlso ParseDate(tk.Text, dat) Then
                    o.Add(New Tok(TokKind.Str, FormatDate(dat)))        ' so it compares with stored dates
                Else
                    o.Add(tk)
                End If
                i += 1
            Loop
            Return FixJoins(FixTop(FixOutput(o)))
        End Function

        ' UPDATE .. SET .. OUTPUT INSERTED.col WHERE ..: the column moves to the end as RETURNING col.
        Private Shared Function FixOutput(ByVal lst As List(Of Tok)) As List(Of Tok)
            Dim i As Integer = lst.FindIndex(Function(x) x.IsWord("OUTPUT"))
            If i < 0 OrElse i + 3 >= lst.Count OrElse Not lst(i + 1).IsWord("INSERTED") Then Return lst
            Dim tkColumn As Tok = lst(i + 3)
            lst.RemoveRange(i, 4)
            lst.Add(New Tok(TokKind.Raw, "RETURNING"))
            lst.Add(tkColumn)
            Return lst
        End Function

        ' TOP 100 PERCENT (all rows) goes.
        Private Shared Function FixTop(ByVal lst As List(Of Tok)) As List(Of Tok)
            For i As Integer = lst.Count - 3 To 0 Step -1
                If lst(i).IsWord("TOP") AndAlso lst(i + 1).Text = "100" AndAlso lst(i + 2).IsWord("PERCENT") Then lst.RemoveRange(i, 3)
            Next
            Return lst
        End Function

        ' A RIGHT JOIN B JOIN C ON x ON y becomes A RIGHT JOIN (B JOIN C ON x) ON y, which SQLite
        ' parses: a join whose right operand itself holds a completed join gets parentheses.
        Private Shared Function FixJoins(ByVal lst As List(Of Tok)) As List(Of Tok)
            Dim aintOpen(lst.Count) As Integer, aintClose(lst.Count) As Integer
            Dim lstPending As New List(Of Integer())       ' {depth, operand start, nested}
            Dim d As Integer = 0
            For i As Integer = 0 To lst.Count - 1
                Dim intDepth As Integer = d
                If lst(i).IsOp("(") Then d += 1
                If lst(i).IsOp(")") Then
                    lstPending.RemoveAll(Function(e) e(0) = intDepth)
                    d -= 1
                End If
                If lst(i).IsWord("JOIN") AndAlso Not (i > 0 AndAlso lst(i - 1).IsWord("CROSS")) Then lstPending.Add(New Integer() {d, i + 1, 0})
                If lst(i).IsWord("ON") Then
                    Dim k As Integer = lstPending.FindLastIndex(Function(e) e(0) = intDepth)
                    If k >= 0 Then
                        Dim aintJoin As Integer() = lstPending(k)
                        lstPending.RemoveAt(k)
                        If aintJoin(2) = 1 Then
                            aintOpen(aintJoin(1)) += 1
                            aintClose(i) += 1
                        End If
                        k = lstPending.FindLastIndex(Function(e) e(0) = intDepth)
                        If k >= 0 Then lstPending(k)(2) = 1
                    End If
                End If
            Next
            Dim o As New List(Of Tok)
            For i As Integer = 0 To lst.Count - 1
                For c As Integer = 1 To aintClose(i)
                    o.Add(New Tok(TokKind.Op, ")"))
                Next
                For c As Integer = 1 To aintOpen(i)
                    o.Add(New Tok(TokKind.Op, "("))
                Next
                o.Add(lst(i))
            Next
            Return o
        End Function

        Private Shared Function MapType(ByVal strType As String) As String
            Select Case strType.ToUpperInvariant()
                ' Only these six types are mapped, and the length in NVARCHAR(n) is dropped;
                ' SQLite enforces no length, so an overlong string is stored whole where SQL
                ' Server raises a truncation error. Any other type name goes to SQLite as written.
                Case "INT" : Return "SS_INT"
                Case "BIT" : Return "SS_BIT_INT"
                Case "DATETIME" : Return "SS_DATETIME_TEXT"
                ' MONEY is held as a double and only rounded to four places when read, so values
                ' are approximate, unlike SQL Server's exact fixed-point money.
                Case "MONEY" : Return "SS_MONEY_REAL"
                ' NOCASE folds only ASCII letters, so "é" and "É" compare unequal here while a
                ' case-insensitive SQL Server collation treats them as equal.
                Case "NTEXT" : Return "SS_NTEXT COLLATE NOCASE"
                Case "NVARCHAR" : Return "SS_NVARCHAR COLLATE NOCASE"
                Case Else : Return strType
            End Select
        End Function

        Private Shared Function Quote(ByVal s As String) As String
            Return """" & s.Replace("""", """""") & """"
        End Function

        ' CREATE TABLE name (column TYPE[(n)] [IDENTITY(1,1)] [NOT NULL] [PRIMARY KEY], ...): IDENTITY
        ' columns become INTEGER PRIMARY KEY AUTOINCREMENT, text columns COLLATE NOCASE, and each
        ' DATETIME column gets triggers that normalise what is written.
        Private Sub CreateTable(ByVal ctx As SessionContext, ByVal lst0 As List(Of Tok))
            Dim lst As List(Of Tok) = Rewrite(lst0, ctx, New List(Of String))
            Dim p As Integer = lst.FindIndex(Function(x) x.IsOp("("))
            Dim strTable As String = lst(p - 1).Text
            Dim lstDefs As New List(Of String), lstDates As New List(Of String)
            For Each it As List(Of Tok) In SplitCommas(lst, p + 1, MatchParen(lst, p))
                Dim strCol As String = it(0).Text
                Dim strType As String = MapType(it(1).Text)
                ' The seed and increment of IDENTITY are ignored and the column also becomes the
                ' primary key; SQLite accepts explicit values for it, which SQL Server refuses
                ' unless IDENTITY_INSERT is on.
                If it.Any(Function(x) x.IsWord("IDENTITY")) Then
                    lstDefs.Add(Quote(strCol) & " INTEGER PRIMARY KEY AUTOINCREMENT")
                Else
                    ' Only NOT, PRIMARY and IDENTITY are looked for in a definition, so DEFAULT,
                    ' CHECK, REFERENCES and UNIQUE clauses are dropped and no default is filled in
                    ' on insert as SQL Server would.
                    lstDefs.Add(Quote(strCol) & " " & strType & If(it.Any(Function(x) x.IsWord("NOT")), " NOT NULL", "") _
                                & If(it.Any(Function(x) x.IsWord("PRIMARY")), " PRIMARY KEY", ""))
                End If
                If strType = "SS_DATETIME_TEXT" Then lstDates.Add(strCol)
            Next
            Dim cn As SqliteConnection = Conn(ctx.CurrentDb)
            Exec(cn, "CREATE TABLE " & Quote(strTable) & " (" & String.Join(", ", lstDefs) & ")")
            For Each strCol As String In lstDates
                Dim strWhen As String = " ON " & Quote(strTable) & " WHEN NEW." & Quote(strCol) & " IS NOT normdt(NEW." & Quote(strCol) & ") BEGIN UPDATE " & Quote(strTable) _
                    & " SET " & Quote(strCol) & " = normdt(" & Quote(strCol) & ") WHERE rowid = NEW.rowid; END"
                Exec(cn, "CREATE TRIGGER " & Quote("__dt_" & strTable & "_" & strCol & "_i") & " AFTER INSERT" & strWhen)
                Exec(cn, "CREATE TRIGGER " & Quote("__dt_" & strTable & "_" & strCol & "_u") & " AFTER UPDATE OF " & Quote(strCol) & strWhen)
            Next
        End Sub
#End Region

#Region "Statements"
        Private Sub RunTokens(ByVal ctx As SessionContext, ByVal lst As List(Of Tok), ByVal dicVars As Dictionary(Of String, Object), ByVal results As List(Of StatementResult))
            For Each lstStatement As List(Of Tok) In SplitStatements(lst)
                Try
                    RunStatement(ctx, lstStatement, dicVars, results)
                Catch ex As SqliteException
                    Throw Failure(ex)
                Catch ex As IOException
                    Throw New SqlFailure(3201, ex.Message)
                End Try
            Next
        End Sub

        Private Shared Function Failure(ByVal ex As SqliteException) As SqlFailure
            Dim astrLines() As String = ex.Message.Split(New Char() {ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
            Dim strMsg As String = astrLines(astrLines.Length - 1)
            Dim m As Match = Regex.Match(strMsg, "no such table: (?:\w+\.)?(.+)$")
            If m.Success Then Return New SqlFailure(208, "Invalid object name '" & m.Groups(1).Value & "'.")
            m = Regex.Match(strMsg, "no such column: (.+)$")
            If m.Success Then Return New SqlFailure(207, "Invalid column name '" & m.Groups(1).Value & "'.")
            If strMsg.Contains("UNIQUE constraint failed") Then Return New SqlFailure(2627, "Violation of PRIMARY KEY constraint. Cannot insert duplicate key (" & strMsg & ").")
            If strMsg.Contains("NOT NULL constraint failed") Then Return New SqlFailure(515, "Cannot insert the value NULL into column (" & strMsg & ").")
            If strMsg.Contains("already exists") Then Return New SqlFailure(2714, "There is already an object with that name in the database (" & strMsg & ").")
            Return New SqlFailure(102, "Incorrect syntax or statement not supported: " & strMsg)
        End Function

        Private Sub RunStatement(ByVal ctx As SessionContext, ByVal lst As List(Of Tok), ByVal dicVars As Dictionary(Of String, Object), ByVal results As List(Of StatementResult))
            Dim r As New StatementResult
            Dim t0 As Tok = lst(0)
            Dim t1 As Tok = If(lst.Count > 1, lst(1), New Tok(TokKind.Op, ""))
            ' A statement is chosen by its first one or two words only: DECLARE, IF, EXEC, BEGIN
            ' TRAN and other forms SQL Server accepts end in error 156, and every SET is dropped,
            ' SET @variable = value included, so such a variable keeps its old value.
            If t0.IsWord("CREATE") AndAlso t1.IsWord("PROC", "PROCEDURE") Then
                CreateProc(ctx, lst)
            ElseIf t0.IsWord("CREATE") AndAlso t1.IsWord("TABLE") Then
                CreateTable(ctx, lst)
            ElseIf t0.IsWord("BACKUP", "RESTORE") Then
                BackupRestore(lst)
            ElseIf t0.IsWord("SET") Then
                ' SET options (NOCOUNT, FMTONLY, ...) are accepted and ignored.
            ElseIf t0.IsWord("SELECT") AndAlso t1.Kind = TokKind.Var AndAlso lst.Count > 3 AndAlso lst(2).IsOp("=") Then
                AssignSelect(ctx, lst, dicVars)
            ElseIf t0.IsWord("SELECT") OrElse (t0.IsWord("UPDATE") AndAlso lst.Exists(Function(x) x.IsWord("OUTPUT"))) Then
                r = Query(ctx, lst, dicVars)
            ElseIf t0.IsWord("INSERT", "UPDATE", "DELETE") Then
                Using cmd As SqliteCommand = Prepare(ctx, lst, dicVars)
                    r.Count = cmd.ExecuteNonQuery()
                    r.CurCmd = If(t0.IsWord("INSERT"), &HC3, If(t0.IsWord("DELETE"), &HC4, &HC5))
                    ' last_insert_rowid gives a value after an insert into any table, so
                    ' @@IDENTITY stays non-NULL where SQL Server returns NULL after an insert into
                    ' a table with no identity column.
                    If t0.IsWord("INSERT") Then
                        Using cmdId As New SqliteCommand("SELECT last_insert_rowid()", cmd.Connection)
                            ctx.LastIdentity = cmdId.ExecuteScalar()
                        End Using
                    End If
                End Using
            Else
                Throw New SqlFailure(156, "Incorrect syntax near '" & t0.Text & "' (not supported by this SQL Server stand-in).")
            End If
            results.Add(r)
        End Sub

        ' The statement translated, its other databases attached and its variables bound.
        Private Function Prepare(ByVal ctx As SessionContext, ByVal lst As List(Of Tok), ByVal dicVars As Dictionary(Of String, Object)) As SqliteCommand
            Dim lstAttach As New List(Of String)
            Dim lstSql As List(Of Tok) = Rewrite(lst, ctx, lstAttach)
            Dim cn As SqliteConnection = Conn(ctx.CurrentDb)
            For Each strDb As String In lstAttach
                Attach(cn, strDb)
            Next
            Dim cmd As New SqliteCommand(JoinSql(lstSql), cn)
            For Each strVar As String In lstSql.Where(Function(x) x.Kind = TokKind.Var).Select(Function(x) x.Text).Distinct()
                If Not dicVars.ContainsKey(strVar) Then
                    cmd.Dispose()
                    Throw New SqlFailure(137, "Must declare the scalar variable """ & strVar & """.")
                End If
                ' ToSqlite turns Decimal into Double and Boolean into 1 or 0, so a decimal
                ' parameter loses SQL Server's exact precision before it is compared or stored.
                cmd.Parameters.AddWithValue(strVar, ToSqlite(dicVars(strVar)))
            Next
            Return cmd
        End Function

        Private Function QueryRaw(ByVal ctx As SessionContext, ByVal lst As List(Of Tok), ByVal dicVars As Dictionary(Of String, Object), ByVal lstNames As List(Of String), ByVal lstDecls As List(Of String)) As List(Of Object())
            Dim lstRows As New List(Of Object())
            Using cmd As SqliteCommand = Prepare(ctx, lst, dicVars)
                Using rdr As SqliteDataReader = cmd.ExecuteReader()
                    For j As Integer = 0 To rdr.FieldCount - 1
                        lstNames.Add(rdr.GetName(j))
                        lstDecls.Add(rdr.GetDataTypeName(j))
                    Next
                    Do While rdr.Read()
                        Dim aobjRow(rdr.FieldCount - 1) As Object
                        For j As Integer = 0 To rdr.FieldCount - 1
                            aobjRow(j) = rdr.GetValue(j)
                        Next
                        lstRows.Add(aobjRow)
                    Loop
                End Using
            End Using
            Return lstRows
        End Function

        Private Function Query(ByVal ctx As SessionContext, ByVal lst As List(Of Tok), ByVal dicVars As Dictionary(Of String, Object)) As StatementResult
            Dim lstNames As New List(Of String), lstDecls As New List(Of String)
            Dim r As New StatementResult
            r.Rows = QueryRaw(ctx, lst, dicVars, lstNames, lstDecls)
            r.Columns = New List(Of ColumnInfo)
            For j As Integer = 0 To lstNames.Count - 1
                Dim col As New ColumnInfo
                col.Name = If(Regex.IsMatch(lstNames(j), "^[\p{L}_#@][\p{L}\p{N}_#@$]*$"), lstNames(j), "")
                ' An expression column's type is read from the rows returned, so one query can
                ' report NVARCHAR on one run and INT on another, and an empty result types it INT;
                ' SQL Server types it from the expression.
                If Not KindFromDecl(lstDecls(j), col) Then KindFromValues(r.Rows, j, col)
                For Each aobjRow As Object() In r.Rows
                    aobjRow(j) = Coerce(col, aobjRow(j))
                    If col.Kind = ColKind.NVarchar AndAlso aobjRow(j) IsNot Nothing AndAlso CStr(aobjRow(j)).Length > 4000 Then col.IsMax = True
                Next
                r.Columns.Add(col)
            Next
            r.Count = r.Rows.Count
            r.CurCmd = &HC1
            Return r
        End Function

        ' SELECT @a = x, @b = y FROM ...: the variables take the last row's values.
        Private Sub AssignSelect(ByVal ctx As SessionContext, ByVal lst As List(Of Tok), ByVal dicVars As Dictionary(Of String, Object))
            Dim intFrom As Integer = lst.Count, d As Integer = 0
            For i As Integer = 1 To lst.Count - 1
                If lst(i).IsOp("(") Then d += 1
                If lst(i).IsOp(")") Then d -= 1
                If d = 0 AndAlso lst(i).IsWord("FROM") Then
                    intFrom = i
                    Exit For
                End If
            Next
            Dim lstQuery As New List(Of Tok) From {lst(0)}
            Dim lstTargets As New List(Of String)
            For Each it As List(Of Tok) In SplitCommas(lst, 1, intFrom)
                If lstTargets.Count > 0 Then lstQuery.Add(New Tok(TokKind.Op, ","))
                lstTargets.Add(it(0).Text)
                lstQuery.AddRange(it.GetRange(2, it.Count - 2))
            Next
            lstQuery.AddRange(lst.GetRange(intFrom, lst.Count - intFrom))
            Dim lstRows As List(Of Object()) = QueryRaw(ctx, lstQuery, dicVars, New List(Of String), New List(Of String))
            If lstRows.Count > 0 Then
                For k As Integer = 0 To lstTargets.Count - 1
                    dicVars(lstTargets(k)) = lstRows(lstRows.Count - 1)(k)
                Next
            End If
        End Sub

        ' CREATE PROCEDURE name @p TYPE [= default] [OUTPUT], ... AS body: kept in __procs.
        Private Sub CreateProc(ByVal ctx As SessionContext, ByVal lst As List(Of Tok))
            Dim i As Integer = 2
            Do While i < lst.Count AndAlso (lst(i).IsName() OrElse lst(i).IsOp(".")) AndAlso Not lst(i).IsWord("AS")
                i += 1
            Loop
            Dim strName As String = lst(i - 1).Text
            Dim intAs As Integer = lst.FindIndex(i, Function(x) x.IsWord("AS"))
            If intAs < 0 Then Throw New SqlFailure(156, "Incorrect syntax: CREATE PROCEDURE without AS.")
            Dim lstParams As List(Of Tok) = lst.GetRange(i, intAs - i)
            If lstParams.Count > 0 AndAlso lstParams(0).IsOp("(") Then lstParams = lstParams.GetRange(1, lstParams.Count - 2)
            Using cmd As New SqliteCommand("INSERT OR REPLACE INTO __procs (name, params, body) VALUES (@n, @p, @b)", Conn(ctx.CurrentDb))
                cmd.Parameters.AddWithValue("@n", strName)
                cmd.Parameters.AddWithValue("@p", JoinSql(lstParams))
                cmd.Parameters.AddWithValue("@b", JoinSql(lst.GetRange(intAs + 1, lst.Count - intAs - 1)))
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        ' BACKUP DATABASE name TO DISK = 'file' / RESTORE DATABASE name FROM DISK = 'file': a copy
        ' of the database file, with every cached connection closed around it.
        Private Sub BackupRestore(ByVal lst As List(Of Tok))
            Dim intDisk As Integer = lst.FindIndex(Function(x) x.IsWord("DISK"))
            If lst.Count < 3 OrElse Not lst(1).IsWord("DATABASE") OrElse intDisk < 0 OrElse intDisk + 2 >= lst.Count Then
                Throw New SqlFailure(156, "Only BACKUP DATABASE name TO DISK = 'file' and RESTORE DATABASE name FROM DISK = 'file' are supported.")
            End If
            Dim strFile As String = lst(intDisk + 2).Text
            If Not Path.IsPathRooted(strFile) Then strFile = Path.Combine(_strFolder, strFile)
            Dim strDb As String = lst(2).Text
            If lst(0).IsWord("BACKUP") Then
                If Not DbExists(strDb) Then Throw New SqlFailure(911, "Database '" & strDb & "' does not exist. Make sure that the name is entered correctly.")
                Conn(strDb)
                ' The backup is a plain copy of the SQLite file, not a SQL Server backup set, and
                ' every cached connection, not only this database's, is closed before the copy.
                CloseAll()
                Dim strDir As String = Path.GetDirectoryName(strFile)
                If strDir <> "" Then Directory.CreateDirectory(strDir)
                File.Copy(DbFile(strDb), strFile, True)
            Else
                If Not File.Exists(strFile) Then Throw New SqlFailure(3201, "Cannot open backup device '" & strFile & "'. Operating system error 2(The system cannot find the file specified.).")
                CloseAll()
                ' RESTORE overwrites the database file with no check that the backup holds this
                ' database, and creates the database if it did not exist; SQL Server asks for WITH
                ' REPLACE when the backup belongs to another database.
                File.Copy(strFile, DbFile(strDb), True)
            End If
        End Sub
#End Region

    End Class

End Namespace
