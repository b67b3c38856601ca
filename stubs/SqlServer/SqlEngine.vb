' Stand-in for Microsoft SQL Server: runs the T-SQL that ZenraVia and its schema use on SQLite,
' with the fewest rewrites, and interprets the stored procedures of the schema.
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

''' <summary>One result set: column names, their declared types and the rows.</summary>
Public Class ResultSet
    Public Names As New List(Of String)
    Public Types As New List(Of String)
    Public Rows As New List(Of Object())
End Class

''' <summary>What one batch or procedure call gives back: result sets and row counts in order
''' (a ResultSet or an Integer each), the return status and the final variable values.</summary>
Public Class Outcome
    Public Items As New List(Of Object)
    Public ReturnStatus As Integer
    Public Variables As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
End Class

''' <summary>An error that reaches the client as an ERROR token.</summary>
Public Class SqlFault
    Inherits Exception
    Public Sub New(Message As String)
        MyBase.New(Message)
    End Sub
End Class

Public Class SqlEngine
    Implements IDisposable

    Public Const DateFormat As String = "yyyy-MM-dd HH:mm:ss.fff"
    Private ReadOnly Db As SqliteConnection
    Private ReadOnly Procedures As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly Gate As New Object
    Private Transaction As SqliteTransaction

    Public Sub New(DatabaseFile As String, SchemaFile As String)
        Dim IsNew = Not File.Exists(DatabaseFile)
        Db = New SqliteConnection("Data Source=" & DatabaseFile)
        Db.Open()
        RegisterFunctions()
        If IsNew Then
            Run("CREATE TABLE StandInProcedure (Name TEXT PRIMARY KEY, Body TEXT); CREATE TABLE StandInRowVersion (Value INTEGER); INSERT INTO StandInRowVersion VALUES (0)")
            Try
                For Each Batch In Regex.Split(File.ReadAllText(SchemaFile), "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                    Batch = Regex.Replace(Batch, "^(\s*--[^\n]*\n)*", "").Trim
                    If Batch <> "" Then LoadBatch(Batch)
                Next
            Catch
                Db.Dispose()
                SqliteConnection.ClearAllPools()
                File.Delete(DatabaseFile)
                Throw
            End Try
        End If
        Using Cmd = New SqliteCommand("SELECT Name, Body FROM StandInProcedure", Db), Reader = Cmd.ExecuteReader()
            While Reader.Read()
                Procedures(Reader.GetString(0)) = Reader.GetString(1)
            End While
        End Using
    End Sub

    Private Sub Run(SQL As String)
        Using Cmd = New SqliteCommand(SQL, Db)
            Cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Sub RegisterFunctions()
        Db.CreateFunction("GETDATE", Function() Date.Now.ToString(DateFormat, CultureInfo.InvariantCulture))
        Db.CreateFunction("ROWVERSION_BYTES", Function(Value As Long) BitConverter.GetBytes(Value).Reverse().ToArray())
        Db.CreateFunction("DATEPART", Function(Part As String, Value As Object) DatePart(Part, Value))
        ' SQL Server's default collation: case-insensitive, and blind to trailing blanks in "=".
        Db.CreateCollation("CI_PAD", Function(X, Y) String.CompareOrdinal(X.TrimEnd(" "c).ToLowerInvariant, Y.TrimEnd(" "c).ToLowerInvariant))
    End Sub

    Private Shared Function DatePart(Part As String, Value As Object) As Object
        If Value Is Nothing OrElse TypeOf Value Is DBNull Then Return DBNull.Value
        Dim D = Date.Parse(Value.ToString, CultureInfo.InvariantCulture)
        ' Fewer parts are known here than in SQL Server; parts such as quarter, dayofyear, week or
        ' millisecond raise a fault instead of giving a number.
        Select Case Part.ToLowerInvariant
            Case "yy", "yyyy", "year" : Return D.Year
            Case "mm", "m", "month" : Return D.Month
            Case "dd", "d", "day" : Return D.Day
            ' Sunday is always 1 here. That matches SQL Server only under its default DATEFIRST of
            ' 7, since SQL Server shifts dw when DATEFIRST changes.
            Case "dw", "weekday" : Return CInt(D.DayOfWeek) + 1
            Case "hh", "hour" : Return D.Hour
            Case "mi", "n", "minute" : Return D.Minute
            Case "ss", "s", "second" : Return D.Second
            Case Else : Throw New SqlFault("DATEPART: unknown part " & Part)
        End Select
    End Function

    ''' <summary>One batch of the schema: a procedure is kept for the interpreter, a table gets
    ''' SQL Server's text collation, SQLite identity and rowversion triggers, the rest runs as T-SQL.</summary>
    Private Sub LoadBatch(Batch As String)
        Dim Proc = Regex.Match(Batch, "^CREATE\s+PROC(?:EDURE)?\s+(?:\[?dbo\]?\.)?\[?(\w+)\]?", RegexOptions.IgnoreCase)
        If Proc.Success Then
            Using Cmd = New SqliteCommand("INSERT INTO StandInProcedure VALUES (@n, @b)", Db)
                Cmd.Parameters.AddWithValue("@n", Proc.Groups(1).Value)
                Cmd.Parameters.AddWithValue("@b", Batch)
                Cmd.ExecuteNonQuery()
            End Using
            Return
        End If
        Dim Table = Regex.Match(Batch, "^CREATE\s+TABLE\s+(?:\[?dbo\]?\.)?\[?(\w+)\]?", RegexOptions.IgnoreCase)
        If Table.Success Then
            Dim SQL = Regex.Replace(Batch, "\b(INT|BIGINT)\s+IDENTITY\s*\(\s*\d+\s*,\s*\d+\s*\)(\s+NOT\s+NULL)?(\s+PRIMARY\s+KEY)?", "INTEGER PRIMARY KEY AUTOINCREMENT", RegexOptions.IgnoreCase)
            SQL = Regex.Replace(SQL, "\b(N?VARCHAR|N?CHAR|VARBINARY)\s*\(\s*MAX\s*\)", "$1", RegexOptions.IgnoreCase)
            SQL = Regex.Replace(SQL, "\b(N?VARCHAR|N?CHAR)\b(\s*\(\s*\d+\s*\))?", "$0 COLLATE CI_PAD", RegexOptions.IgnoreCase)
            Run(Translate(SQL))
            Dim RowVersion = Regex.Match(Batch, "\[?(\w+)\]?\s+(ROWVERSION|TIMESTAMP)\b", RegexOptions.IgnoreCase)
            If RowVersion.Success Then
                Dim Name = Table.Groups(1).Value, Col = RowVersion.Groups(1).Value
                For Each Evt In {"INSERT", "UPDATE"}
                    Run(String.Format("CREATE TRIGGER StandIn_{0}_{1} AFTER {1} ON {0} BEGIN UPDATE StandInRowVersion SET Value = Value + 1; " &
                                      "UPDATE {0} SET {2} = ROWVERSION_BYTES((SELECT Value FROM StandInRowVersion)) WHERE rowid = NEW.rowid; END", Name, Evt, Col))
                Next
            End If
            Return
        End If
        If Regex.IsMatch(Batch, "^CREATE\s+VIEW\b", RegexOptions.IgnoreCase) Then
            Run(Translate(Batch))
            Return
        End If
        Execute(Batch, Nothing)
    End Sub

#Region "T-SQL to SQLite"
    Private Shared ReadOnly StringLiteral As New Regex("N?'(?:[^']|'')*'", RegexOptions.IgnoreCase)
    Private Shared ReadOnly DateLiteral As New Regex("^'(\d{4})(\d{2})(\d{2})(?: (\d{2}):(\d{2})(?::(\d{2})(?:\.(\d{1,3}))?)?)?'$")

    ''' <summary>Rewrites T-SQL into SQLite, leaving string literals alone but for the N prefix and
    ''' the yyyyMMdd date forms, which become the stored date text.</summary>
    Public Shared Function Translate(SQL As String) As String
        Dim Parts As New List(Of String)
        Dim Last = 0
        For Each M As Match In StringLiteral.Matches(SQL)
            If M.Index > 0 AndAlso (Char.IsLetterOrDigit(SQL(M.Index - 1)) OrElse SQL(M.Index - 1) = "_"c) AndAlso M.Value(0) <> "'"c Then Continue For
            Parts.Add(TranslateCode(SQL.Substring(Last, M.Index - Last)))
            Dim Literal = If(M.Value(0) = "'"c, M.Value, M.Value.Substring(1))
            Dim D = DateLiteral.Match(Literal)
            If D.Success Then
                Literal = String.Format("'{0}-{1}-{2} {3}:{4}:{5}.{6}'", D.Groups(1).Value, D.Groups(2).Value, D.Groups(3).Value,
                                        If(D.Groups(4).Success, D.Groups(4).Value, "00"), If(D.Groups(5).Success, D.Groups(5).Value, "00"),
                                        If(D.Groups(6).Success, D.Groups(6).Value, "00"), D.Groups(7).Value.PadRight(3, "0"c))
            End If
            Parts.Add(Chr(1) & Literal & Chr(2))
            Last = M.Index + M.Length
        Next
        Parts.Add(TranslateCode(SQL.Substring(Last)))
        Dim Result = MoveTopToLimit(String.Concat(Parts))
        Return Result.Replace(Chr(1), "").Replace(Chr(2), "")
    End Function

    Private Shared Function TranslateCode(Code As String) As String
        Code = Regex.Replace(Code, "\[?\bdbo\]?\.", "", RegexOptions.IgnoreCase)
        Code = Regex.Replace(Code, "\bISNULL\s*\(", "IFNULL(", RegexOptions.IgnoreCase)
        ' SQLite's LENGTH counts trailing blanks, while SQL Server's LEN leaves them out, so 'ab
        ' ' gives 4 here and 2 there.
        Code = Regex.Replace(Code, "\bLEN\s*\(", "LENGTH(", RegexOptions.IgnoreCase)
        Code = Regex.Replace(Code, "\bDATEPART\s*\(\s*(\w+)\s*,", "DATEPART('$1',", RegexOptions.IgnoreCase)
        ' Both become the connection's last inserted row id. SQL Server instead limits
        ' SCOPE_IDENTITY to the current scope and lets @@IDENTITY see rows inserted by triggers.
        Code = Regex.Replace(Code, "\bSCOPE_IDENTITY\s*\(\s*\)|@@IDENTITY\b", "last_insert_rowid()", RegexOptions.IgnoreCase)
        Code = Regex.Replace(Code, "\bWITH\s*\(\s*NOLOCK\s*\)", "", RegexOptions.IgnoreCase)
        ' SQLite's parameter names are case-sensitive, T-SQL's variables are not.
        Return Regex.Replace(Code, "(?<!@)@\w+", Function(M) M.Value.ToLowerInvariant())
    End Function

    ''' <summary>SELECT TOP n ... becomes SELECT ... LIMIT n at the end of the same query level.</summary>
    Private Shared Function MoveTopToLimit(SQL As String) As String
        ' Only a literal count is moved. TOP with a variable, an expression or PERCENT reaches
        ' SQLite unchanged, though SQL Server accepts all of them.
        Dim Top = New Regex("\bSELECT\s+(DISTINCT\s+)?TOP\s*\(?\s*(\d+)\s*\)?", RegexOptions.IgnoreCase)
        Dim M = Top.Match(SQL)
        While M.Success
            Dim Depth = 0, InString = False, Pos = M.Index + M.Length
            Do While Pos < SQL.Length
                Dim C = SQL(Pos)
                If C = Chr(1) Then InString = True
                If C = Chr(2) Then InString = False
                If Not InString Then
                    If C = "("c Then Depth += 1
                    If C = ")"c Then
                        If Depth = 0 Then Exit Do
                        Depth -= 1
                    End If
                    If C = ";"c AndAlso Depth = 0 Then Exit Do
                End If
                Pos += 1
            Loop
            SQL = SQL.Substring(0, M.Index) & "SELECT " & M.Groups(1).Value & SQL.Substring(M.Index + M.Length, Pos - M.Index - M.Length).TrimEnd() &
                  " LIMIT " & M.Groups(2).Value & SQL.Substring(Pos)
            M = Top.Match(SQL)
        End While
        Return SQL
    End Function
#End Region

#Region "Statements"
    Private Class Token
        Public Text As String
        Public Start As Integer
        Public Upper As String
    End Class

    Private Shared ReadOnly TokenPattern As New Regex("N?'(?:[^']|'')*'|\[[^\]]*\]|@@?\w+|\w+|--[^\n]*|/\*.*?\*/|\s+|.", RegexOptions.Singleline)

    Private Shared Function Tokenize(SQL As String) As List(Of Token)
        Dim Tokens As New List(Of Token)
        For Each M As Match In TokenPattern.Matches(SQL)
            If M.Value.Trim = "" OrElse M.Value.StartsWith("--") OrElse M.Value.StartsWith("/*") Then Continue For
            Tokens.Add(New Token With {.Text = M.Value, .Start = M.Index, .Upper = M.Value.ToUpperInvariant})
        Next
        Return Tokens
    End Function

    Private Shared ReadOnly StatementWords As New HashSet(Of String) From {"BEGIN", "RAISERROR", "RETURN", "SET", "INSERT", "UPDATE", "DELETE", "SELECT", "IF", "DECLARE", "WITH"}

    ''' <summary>A statement: simple text, an IF with its branches, or a BEGIN ... END block.</summary>
    Private Class Statement
        Public Text As String
        Public Condition As String
        Public Body As List(Of Statement)
        Public ElseBody As List(Of Statement)
    End Class

    Private Shared Function ParseStatements(SQL As String, Tokens As List(Of Token), ByRef I As Integer, UntilEnd As Boolean) As List(Of Statement)
        Dim Result As New List(Of Statement)
        Do While I < Tokens.Count
            If Tokens(I).Text = ";" Then I += 1 : Continue Do
            If UntilEnd AndAlso Tokens(I).Upper = "END" Then I += 1 : Exit Do
            Result.Add(ParseStatement(SQL, Tokens, I))
        Loop
        Return Result
    End Function

    ''' <summary>
    ''' Only BEGIN...END blocks and IF...ELSE get structure here. WHILE is not recognized and
    ''' reaches SQLite as plain statement text, where SQL Server would loop.
    ''' </summary>
    Private Shared Function ParseStatement(SQL As String, Tokens As List(Of Token), ByRef I As Integer) As Statement
        Do While I < Tokens.Count AndAlso Tokens(I).Text = ";"
            I += 1
        Loop
        Dim First = Tokens(I).Upper
        If First = "BEGIN" AndAlso Not (I + 1 < Tokens.Count AndAlso Tokens(I + 1).Upper.StartsWith("TRAN")) Then
            I += 1
            Return New Statement With {.Body = ParseStatements(SQL, Tokens, I, True)}
        End If
        If First = "IF" Then
            Dim Start = I + 1, Depth = 0
            I += 1
            Do While I < Tokens.Count AndAlso Not (Depth = 0 AndAlso I > Start AndAlso StatementWords.Contains(Tokens(I).Upper))
                If Tokens(I).Text = "(" Then Depth += 1
                If Tokens(I).Text = ")" Then Depth -= 1
                I += 1
            Loop
            Dim Stmt As New Statement With {.Condition = SQL.Substring(Tokens(Start).Start, Tokens(I).Start - Tokens(Start).Start)}
            Stmt.Body = New List(Of Statement) From {ParseStatement(SQL, Tokens, I)}
            Dim J = I
            Do While J < Tokens.Count AndAlso Tokens(J).Text = ";"
                J += 1
            Loop
            If J < Tokens.Count AndAlso Tokens(J).Upper = "ELSE" Then
                I = J + 1
                Stmt.ElseBody = New List(Of Statement) From {ParseStatement(SQL, Tokens, I)}
            End If
            Return Stmt
        End If
        Dim From = I, Level = 0, Cases = 0
        Do While I < Tokens.Count
            Dim T = Tokens(I)
            If T.Text = "(" Then Level += 1
            If T.Text = ")" Then Level -= 1
            If T.Upper = "CASE" Then Cases += 1
            If Level = 0 AndAlso (T.Text = ";" OrElse (Cases = 0 AndAlso (T.Upper = "END" OrElse T.Upper = "ELSE"))) Then Exit Do
            If T.Upper = "END" AndAlso Cases > 0 Then Cases -= 1
            I += 1
        Loop
        Dim EndPos = If(I < Tokens.Count, Tokens(I).Start, SQL.Length)
        If I < Tokens.Count AndAlso Tokens(I).Text = ";" Then I += 1
        Return New Statement With {.Text = SQL.Substring(Tokens(From).Start, EndPos - Tokens(From).Start).Trim}
    End Function

    Private Class ReturnSignal
        Inherits Exception
        Public Status As Integer
    End Class
#End Region

#Region "Execution"
    ''' <summary>Runs a batch of T-SQL.</summary>
    Public Function Execute(SQL As String, Variables As Dictionary(Of String, Object)) As Outcome
        SyncLock Gate
            Dim Result As New Outcome
            If Variables IsNot Nothing Then
                For Each KV In Variables
                    Result.Variables(KV.Key) = KV.Value
                Next
            End If
            Dim Tokens = Tokenize(SQL)
            Dim Statements = ParseStatements(SQL, Tokens, 0, False)
            Dim Outer = Transaction Is Nothing
            ' A batch runs as one SQLite transaction, and a fault rolls it back as a whole.
            ' Without an explicit transaction, SQL Server commits each statement on its own and
            ' keeps those that ran before the error.
            If Outer Then Transaction = Db.BeginTransaction()
            Try
                Try
                    RunStatements(Statements, Result, New Integer() {0})
                Catch R As ReturnSignal
                    Result.ReturnStatus = R.Status
                Catch Ex As SqliteException
                    Throw New SqlFault(Ex.Message)
                End Try
                If Outer Then Transaction.Commit()
            Finally
                If Outer Then
                    Transaction.Dispose()
                    Transaction = Nothing
                End If
            End Try
            Return Result
        End SyncLock
    End Function

    ''' <summary>Calls a stored procedure of the schema. Args are the caller's parameters by name
    ''' (with "@"); the outcome's Variables hold every parameter's final value.</summary>
    Public Function CallProcedure(Name As String, Args As List(Of KeyValuePair(Of String, Object))) As Outcome
        Dim Text As String = Nothing
        If Not Procedures.TryGetValue(Name.Replace("[", "").Replace("]", "").Replace("dbo.", ""), Text) Then Throw New SqlFault("Could not find stored procedure '" & Name & "'.")
        Dim Tokens = Tokenize(Text)
        ' Header: CREATE PROCEDURE name params AS body
        Dim I = 0
        Do While Tokens(I).Upper <> "PROC" AndAlso Tokens(I).Upper <> "PROCEDURE"
            I += 1
        Loop
        I += 2
        Do While Tokens(I).Text = "." OrElse (I > 0 AndAlso Tokens(I - 1).Text = ".")
            I += 1
        Loop
        Dim Declared As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Dim Required As New List(Of String)
        Dim Depth = 0
        Dim ParamStart = I
        Do While Not (Depth = 0 AndAlso Tokens(I).Upper = "AS")
            If Tokens(I).Text = "(" Then Depth += 1
            If Tokens(I).Text = ")" Then Depth -= 1
            I += 1
        Loop
        Dim Header = If(I > ParamStart, Text.Substring(Tokens(ParamStart).Start, Tokens(I).Start - Tokens(ParamStart).Start), "")
        For Each Param As Match In Regex.Matches(Header, "(@\w+)\s+[\w]+(?:\s*\([^)]*\))?(?:\s*=\s*(N?'(?:[^']|'')*'|-?[\w.]+))?", RegexOptions.IgnoreCase)
            If Param.Groups(2).Success Then
                Dim Def = Param.Groups(2).Value
                Declared(Param.Groups(1).Value) = If(Def.ToUpperInvariant = "NULL", DBNull.Value, Execute("SELECT " & Def, Nothing).Items.OfType(Of ResultSet).First.Rows(0)(0))
            Else
                Declared(Param.Groups(1).Value) = DBNull.Value
                Required.Add(Param.Groups(1).Value)
            End If
        Next
        For Each Arg In Args
            ' Every argument must carry a declared name, and an unnamed one fails here as too many
            ' arguments. SQL Server matches unnamed parameters by position.
            If Not Declared.ContainsKey(Arg.Key) Then Throw New SqlFault(String.Format("Procedure or function {0} has too many arguments specified ({1}).", Name, Arg.Key))
            Declared(Arg.Key) = Arg.Value
            Required.Remove(Arg.Key)
        Next
        If Required.Count > 0 Then Throw New SqlFault(String.Format("Procedure or function '{0}' expects parameter '{1}', which was not supplied.", Name, Required(0)))
        Dim Body = Text.Substring(Tokens(I).Start + 2)
        Return Execute(Body, Declared)
    End Function

    Private Sub RunStatements(Statements As List(Of Statement), Result As Outcome, RowCount As Integer())
        For Each S In Statements
            If S.Condition IsNot Nothing Then
                If Convert.ToInt64(Scalar("SELECT CASE WHEN " & S.Condition & " THEN 1 ELSE 0 END", Result, RowCount)) = 1 Then
                    RunStatements(S.Body, Result, RowCount)
                ElseIf S.ElseBody IsNot Nothing Then
                    RunStatements(S.ElseBody, Result, RowCount)
                End If
            ElseIf S.Body IsNot Nothing Then
                RunStatements(S.Body, Result, RowCount)
            Else
                RunSimple(S.Text, Result, RowCount)
            End If
        Next
    End Sub

    Private Sub RunSimple(Text As String, Result As Outcome, RowCount As Integer())
        Dim Upper = Text.ToUpperInvariant
        Dim M As Match
        ' These statements are skipped. SET NOCOUNT ON still leaves row counts in the outcome, and
        ' BEGIN TRAN, COMMIT and ROLLBACK have no effect beyond the batch's own transaction, while
        ' SQL Server carries out each of them.
        If Regex.IsMatch(Upper, "^(SET\s+(NOCOUNT|XACT_ABORT|ANSI_\w+|QUOTED_IDENTIFIER|DATEFORMAT)\b|BEGIN\s+TRAN|COMMIT|ROLLBACK|PRINT\b)") Then Return
        M = Regex.Match(Text, "^RAISERROR\s*\(\s*N?'((?:[^']|'')*)'", RegexOptions.IgnoreCase)
        ' Every RAISERROR ends the batch here, with its text as the fault, its severity ignored
        ' and its format arguments left unfilled. In SQL Server a severity of 10 or less is only a
        ' message and execution goes on.
        If M.Success Then Throw New SqlFault(M.Groups(1).Value.Replace("''", "'"))
        M = Regex.Match(Text, "^RETURN\b\s*(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If M.Success Then
            Throw New ReturnSignal With {.Status = If(M.Groups(1).Value.Trim = "", 0, CInt(Scalar("SELECT " & M.Groups(1).Value, Result, RowCount)))}
        End If
        ' Only the first variable of a DECLARE is recorded here, while SQL Server declares each
        ' variable of a comma-separated list.
        M = Regex.Match(Text, "^DECLARE\s+(@\w+)\s+[^=]+?(?:=\s*(.*))?$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If M.Success Then
            Result.Variables(M.Groups(1).Value) = If(M.Groups(2).Success, Scalar("SELECT " & M.Groups(2).Value, Result, RowCount), DBNull.Value)
            Return
        End If
        M = Regex.Match(Text, "^SET\s+(@\w+)\s*=\s*(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If M.Success Then
            Result.Variables(M.Groups(1).Value) = Scalar("SELECT " & M.Groups(2).Value, Result, RowCount)
            Return
        End If
        If Regex.IsMatch(Text, "^SELECT\s+@\w+\s*=(?!=)", RegexOptions.IgnoreCase) Then
            Dim Targets As New List(Of String)
            Dim Assignment = Regex.Replace(Text, "(?<=^SELECT\s+|,\s*)(@\w+)\s*=(?!=)\s*", Function(V)
                                                                                       Targets.Add(V.Groups(1).Value)
                                                                                       Return ""
                                                                                   End Function, RegexOptions.IgnoreCase)
            Dim Rows = Query(Assignment, Result, RowCount)
            If Rows.Rows.Count > 0 Then
                For K = 0 To Targets.Count - 1
                    Result.Variables(Targets(K)) = Rows.Rows(Rows.Rows.Count - 1)(K)
                Next
            End If
            Return
        End If
        If Regex.IsMatch(Upper, "^(SELECT|WITH)\b") Then
            Dim Rows = Query(Text, Result, RowCount)
            Result.Items.Add(Rows)
            Return
        End If
        Using Cmd = NewCommand(Text, Result, RowCount)
            RowCount(0) = Cmd.ExecuteNonQuery()
        End Using
        If Regex.IsMatch(Upper, "^(INSERT|UPDATE|DELETE)\b") Then Result.Items.Add(RowCount(0))
    End Sub

    Private Function NewCommand(Text As String, Result As Outcome, RowCount As Integer()) As SqliteCommand
        Dim SQL = Translate(Regex.Replace(Text, "@@ROWCOUNT\b", RowCount(0).ToString, RegexOptions.IgnoreCase))
        Dim Cmd = New SqliteCommand(SQL, Db, Transaction)
        For Each KV In Result.Variables
            If SQL.Contains(KV.Key.ToLowerInvariant) Then Cmd.Parameters.AddWithValue(KV.Key.ToLowerInvariant, ToStored(KV.Value))
        Next
        Return Cmd
    End Function

    Private Function Query(Text As String, Result As Outcome, RowCount As Integer()) As ResultSet
        Dim Rows As New ResultSet
        Using Cmd = NewCommand(Text, Result, RowCount), Reader = Cmd.ExecuteReader()
            For C = 0 To Reader.FieldCount - 1
                Rows.Names.Add(Reader.GetName(C))
                Rows.Types.Add(Nothing)
            Next
            While Reader.Read()
                Dim Values(Reader.FieldCount - 1) As Object
                Reader.GetValues(Values)
                Rows.Rows.Add(Values)
                For C = 0 To Reader.FieldCount - 1
                    If Rows.Types(C) Is Nothing AndAlso Not Reader.IsDBNull(C) Then Rows.Types(C) = Reader.GetDataTypeName(C)
                Next
            End While
            For C = 0 To Reader.FieldCount - 1
                If Rows.Types(C) Is Nothing Then
                    Try
                        Rows.Types(C) = Reader.GetDataTypeName(C)
                    Catch Ex As InvalidOperationException
                    End Try
                    ' Without a value SQLite can't type an expression column (it says BLOB).
                    If Rows.Types(C) Is Nothing OrElse Rows.Types(C) = "BLOB" Then Rows.Types(C) = ExpressionType(Text, Rows.Names(C))
                End If
            Next
        End Using
        RowCount(0) = Rows.Rows.Count
        Return Rows
    End Function

    ''' <summary>The type SQL Server gives an expression column: int for DATEPART, else text.</summary>
    Private Shared Function ExpressionType(SQL As String, Name As String) As String
        ' Any other expression column without a value is called NVARCHAR here, while SQL Server
        ' types it from the expression, such as int for a sum of ints.
        Return If(Regex.IsMatch(SQL, "\bDATEPART\s*\([^()]*\)\s+(AS\s+)?\[?" & Regex.Escape(Name) & "\b", RegexOptions.IgnoreCase), "INT", "NVARCHAR")
    End Function

    Private Function Scalar(Text As String, Result As Outcome, RowCount As Integer()) As Object
        Dim Saved = RowCount(0)
        Dim Rows = Query(Text, Result, RowCount)
        RowCount(0) = Saved
        Return If(Rows.Rows.Count = 0, DBNull.Value, Rows.Rows(0)(0))
    End Function

    ''' <summary>How a caller's value is stored in SQLite: dates as text, flags as 0/1, decimals
    ''' as numbers.</summary>
    Public Shared Function ToStored(Value As Object) As Object
        Select Case True
            Case Value Is Nothing : Return DBNull.Value
            Case TypeOf Value Is Date : Return CDate(Value).ToString(DateFormat, CultureInfo.InvariantCulture)
            Case TypeOf Value Is Boolean : Return If(CBool(Value), 1L, 0L)
            ' Decimals become doubles here, so digits beyond double precision are lost, while SQL
            ' Server stores decimals exactly.
            Case TypeOf Value Is Decimal : Return CDbl(Value)
            Case Else : Return Value
        End Select
    End Function
#End Region

    Public Sub Dispose() Implements IDisposable.Dispose
        Db.Dispose()
    End Sub
End Class
