' Stand-in for Microsoft SQL Server (part of stubs/SqlServer): one client's database session.
' Statements go to SQLite, after the few T-SQL forms the library writes are translated.
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

''' <summary>The outcome of one statement: rows (Columns set) or a count of changed rows.</summary>
Public Class Result
    Public Columns As String()
    Public Rows As New List(Of Object())
    Public Count As Long
    Public Verb As String
End Class

Public Class Session
    Private Shared ReadOnly Procedures As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
    Private Shared ReadOnly TokenRx As New Regex(
        "'(?:[^']|'')*'|--[^\r\n]*|/\*[\s\S]*?\*/|\[[^\]]*\]|""[^""]*""|@@?\w+|\d+(?:\.\d+)?(?:[eE][-+]?\d+)?|\w+|<>|<=|>=|!=|\|\||\S")
    Private Shared ReadOnly TextTypes As New HashSet(Of String)({"char", "varchar", "nchar", "nvarchar", "text", "ntext"}, StringComparer.OrdinalIgnoreCase)
    Private Shared ReadOnly NotOperands As New HashSet(Of String)({"select", "where", "and", "or", "not", "on", "then", "else", "when", "case", "by", "set", "in", "is", "like", "return", "as"}, StringComparer.OrdinalIgnoreCase)

    Public ReadOnly Database As String
    Private ReadOnly Folder As String
    Private ReadOnly Conn As SqliteConnection
    Private ReadOnly Attached As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    Public Sub New(ByVal folder As String, ByVal database As String)
        Me.Folder = folder
        Me.Database = If(database = "", "master", database)
        Conn = New SqliteConnection("Data Source=" & DbFile(Me.Database) & ";Pooling=False;Default Timeout=30")
        Conn.Open()
        ' T-SQL's + joins text and adds numbers; left(text, n) keeps the first n characters.
        Conn.CreateFunction(Of Object, Object, Object)("tsql_add",
            Function(a, b)
                If IsNull(a) OrElse IsNull(b) Then Return DBNull.Value
                If IsNumber(a) AndAlso IsNumber(b) Then
                    If TypeOf a Is Long AndAlso TypeOf b Is Long Then Return CLng(a) + CLng(b)
                    Return CDbl(a) + CDbl(b)
                End If
                Return AsText(a) & AsText(b)
            End Function)
        Conn.CreateFunction(Of Object, Long, Object)("tsql_left",
            Function(a, n) If(IsNull(a), DBNull.Value, CObj(Left(AsText(a), CInt(Math.Max(n, 0))))))
        Execute("PRAGMA journal_mode=WAL", Nothing)
    End Sub

    Public Sub Close()
        Conn.Dispose()
    End Sub

    ''' <summary>Runs a batch with its parameters (names taken without regard to case).</summary>
    Public Function Run(ByVal batch As String, ByVal params As Dictionary(Of String, Object)) As List(Of Result)
        Dim toks As List(Of String) = Tokenize(batch)
        If toks.Count > 3 AndAlso Word(toks(0), "create") AndAlso (Word(toks(1), "procedure") OrElse Word(toks(1), "proc")) Then
            ' CREATE PROCEDURE name @p type, ... AS statements: kept as parameter names, then body.
            Dim at As Integer = toks.FindIndex(Function(t) Word(t, "as"))
            Dim kept As List(Of String) = toks.Skip(2).Take(at - 2).Where(Function(t) t.StartsWith("@")).ToList()
            kept.Add("AS")
            kept.AddRange(toks.Skip(at + 1))
            SyncLock Procedures
                Procedures(Database & "|" & Unquote(toks(If(toks(3) = ".", 4, 2)))) = kept
            End SyncLock
            Return New List(Of Result)
        End If
        Return RunTokens(toks, params)
    End Function

    Private Function RunTokens(ByVal toks As List(Of String), ByVal params As Dictionary(Of String, Object)) As List(Of Result)
        Dim results As New List(Of Result)
        For Each stmt As List(Of String) In SplitOn(toks, ";")
            If stmt.Count = 0 Then Continue For
            If Word(stmt(0), "exec") OrElse Word(stmt(0), "execute") Then
                results.AddRange(RunTokens(ProcedureBody(stmt), params))
            Else
                results.Add(Execute(Translate(stmt), params))
            End If
        Next
        Return results
    End Function

    ''' <summary>EXEC name arg, ...: the procedure's statements with its parameters replaced by the arguments.</summary>
    Private Function ProcedureBody(ByVal stmt As List(Of String)) As List(Of String)
        Dim nameEnd As Integer = If(stmt.Count > 2 AndAlso stmt(2) = ".", 3, 1)
        Dim kept As List(Of String) = Nothing
        SyncLock Procedures
            If Not Procedures.TryGetValue(Database & "|" & Unquote(stmt(nameEnd)), kept) Then
                Throw New Exception("Could not find stored procedure '" & Unquote(stmt(nameEnd)) & "'.")
            End If
        End SyncLock
        Dim names As Integer = kept.IndexOf("AS")
        Dim args As List(Of List(Of String)) = SplitOn(stmt.Skip(nameEnd + 1).ToList(), ",")
        Dim body As New List(Of String)
        For Each t As String In kept.Skip(names + 1)
            Dim i As Integer = kept.Take(names).ToList().FindIndex(Function(n) String.Equals(n, t, StringComparison.OrdinalIgnoreCase))
            If i >= 0 AndAlso i < args.Count Then body.AddRange(args(i)) Else body.Add(t)
        Next
        Return body
    End Function

    ''' <summary>Runs one SQLite statement and reads all of its rows.</summary>
    Public Function Execute(ByVal sql As String, ByVal params As Dictionary(Of String, Object)) As Result
        Dim res As New Result With {.Verb = sql.TrimStart().Split(" "c)(0).ToUpperInvariant()}
        Using cmd As SqliteCommand = Conn.CreateCommand()
            cmd.CommandText = sql
            If params IsNot Nothing Then
                For Each p In params
                    cmd.Parameters.AddWithValue(p.Key.ToLowerInvariant(), If(p.Value, DBNull.Value))
                Next
            End If
            Using rd As SqliteDataReader = cmd.ExecuteReader()
                If rd.FieldCount > 0 Then
                    res.Columns = Enumerable.Range(0, rd.FieldCount).Select(Function(i) rd.GetName(i)).ToArray()
                    While rd.Read()
                        Dim row(rd.FieldCount - 1) As Object
                        rd.GetValues(row)
                        res.Rows.Add(row)
                    End While
                    res.Count = res.Rows.Count
                Else
                    res.Count = Math.Max(rd.RecordsAffected, 0)
                End If
            End Using
        End Using
        Return res
    End Function

    ''' <summary>Rewrites one T-SQL statement for SQLite.</summary>
    Private Function Translate(ByVal t As List(Of String)) As String
        Dim isCreateTable As Boolean = t.Count > 1 AndAlso Word(t(0), "create") AndAlso Word(t(1), "table")
        Dim i As Integer = 0
        While i < t.Count
            If t(i).StartsWith("@") AndAlso Not t(i).StartsWith("@@") Then t(i) = t(i).ToLowerInvariant()
            If i + 3 < t.Count AndAlso t(i + 1) = "." AndAlso Word(Unquote(t(i + 2)), "dbo") AndAlso t(i + 3) = "." Then
                ' [X].dbo.T is table T of database X, attached on first use.
                Dim db As String = Unquote(t(i))
                t.RemoveRange(i, 4)
                If Not String.Equals(db, Database, StringComparison.OrdinalIgnoreCase) Then
                    Attach(db)
                    t.InsertRange(i, {"""" & db & """", "."})
                    i += 2
                End If
                Continue While
            End If
            If Word(Unquote(t(i)), "dbo") AndAlso i + 1 < t.Count AndAlso t(i + 1) = "." AndAlso (i = 0 OrElse t(i - 1) <> ".") Then
                t.RemoveRange(i, 2)
                Continue While
            End If
            If Word(t(i), "left") AndAlso i + 1 < t.Count AndAlso t(i + 1) = "(" Then t(i) = "tsql_left"
            If isCreateTable AndAlso TextTypes.Contains(t(i)) Then
                Dim after As Integer = If(i + 1 < t.Count AndAlso t(i + 1) = "(", Matching(t, i + 1, 1), i)
                t.InsertRange(after + 1, {"COLLATE", "NOCASE"})
            End If
            i += 1
        End While
        Do
            Dim plus As Integer = Enumerable.Range(1, Math.Max(t.Count - 2, 0)).Where(Function(k) t(k) = "+" AndAlso IsOperandEnd(t(k - 1))).DefaultIfEmpty(-1).First()
            If plus < 0 Then Exit Do
            Dim first As Integer = OperandStart(t, plus - 1)
            Dim last As Integer = OperandEnd(t, plus + 1)
            Dim call_ As New List(Of String) From {"tsql_add", "("}
            call_.AddRange(t.GetRange(first, plus - first))
            call_.Add(",")
            call_.AddRange(t.GetRange(plus + 1, last - plus))
            call_.Add(")")
            t.RemoveRange(first, last - first + 1)
            t.InsertRange(first, call_)
        Loop
        Return String.Join(" ", t)
    End Function

    Private Function OperandStart(ByVal t As List(Of String), ByVal j As Integer) As Integer
        Do
            If t(j) = ")" Then
                j = Matching(t, j, -1)
                If j > 0 AndAlso IsName(t(j - 1)) Then j -= 1
            Else
                While j >= 2 AndAlso t(j - 1) = "."
                    j -= 2
                End While
            End If
            If j >= 2 AndAlso {"*", "/", "%", "-"}.Contains(t(j - 1)) AndAlso IsOperandEnd(t(j - 2)) Then
                j -= 2
            Else
                Return j
            End If
        Loop
    End Function

    Private Function OperandEnd(ByVal t As List(Of String), ByVal k As Integer) As Integer
        Do
            If t(k) = "-" OrElse t(k) = "+" Then k += 1
            If t(k) = "(" Then
                k = Matching(t, k, 1)
            ElseIf k + 1 < t.Count AndAlso t(k + 1) = "(" AndAlso IsName(t(k)) Then
                k = Matching(t, k + 1, 1)
            Else
                While k + 2 < t.Count AndAlso t(k + 1) = "."
                    k += 2
                End While
            End If
            If k + 2 < t.Count AndAlso {"*", "/", "%"}.Contains(t(k + 1)) Then
                k += 2
            Else
                Return k
            End If
        Loop
    End Function

    Private Sub Attach(ByVal db As String)
        If Attached.Contains(db) Then Return
        Using cmd As SqliteCommand = Conn.CreateCommand()
            cmd.CommandText = "ATTACH DATABASE $file AS """ & db & """"
            cmd.Parameters.AddWithValue("$file", DbFile(db))
            cmd.ExecuteNonQuery()
        End Using
        Attached.Add(db)
    End Sub

    ''' <summary>The SQLite file of a database; names match without regard to case, as in SQL Server.</summary>
    Private Function DbFile(ByVal db As String) As String
        Dim found As String = Directory.GetFiles(Folder, "*.db").FirstOrDefault(Function(f) String.Equals(Path.GetFileNameWithoutExtension(f), db, StringComparison.OrdinalIgnoreCase))
        Return If(found, Path.Combine(Folder, db & ".db"))
    End Function

    Private Shared Function Tokenize(ByVal sql As String) As List(Of String)
        Return TokenRx.Matches(sql).Cast(Of Match)().Select(Function(m) m.Value).Where(Function(s) Not s.StartsWith("--") AndAlso Not s.StartsWith("/*")).ToList()
    End Function

    Private Shared Function SplitOn(ByVal toks As List(Of String), ByVal sep As String) As List(Of List(Of String))
        Dim parts As New List(Of List(Of String)) From {New List(Of String)}
        Dim depth As Integer = 0
        For Each t As String In toks
            If t = "(" Then depth += 1
            If t = ")" Then depth -= 1
            If t = sep AndAlso depth = 0 Then parts.Add(New List(Of String)) Else parts.Last().Add(t)
        Next
        Return parts
    End Function

    ''' <summary>The index of the parenthesis that matches the one at k, looking forward (direction 1) or back (direction -1).</summary>
    Private Shared Function Matching(ByVal t As List(Of String), ByVal k As Integer, ByVal direction As Integer) As Integer
        Dim depth As Integer = 0
        Do
            If t(k) = "(" Then depth += direction
            If t(k) = ")" Then depth -= direction
            If depth = 0 Then Return k
            k += direction
        Loop
    End Function

    Private Shared Function IsName(ByVal t As String) As Boolean
        Return (Char.IsLetter(t(0)) OrElse t(0) = "_"c OrElse t(0) = "["c OrElse t(0) = """"c) AndAlso Not NotOperands.Contains(t)
    End Function

    Private Shared Function IsOperandEnd(ByVal t As String) As Boolean
        Return t = ")" OrElse IsName(t) OrElse Char.IsDigit(t(0)) OrElse t(0) = "'"c OrElse t(0) = "@"c
    End Function

    Private Shared Function Word(ByVal t As String, ByVal w As String) As Boolean
        Return String.Equals(t, w, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function Unquote(ByVal t As String) As String
        Return If(t.StartsWith("[") OrElse t.StartsWith(""""), t.Substring(1, t.Length - 2), t)
    End Function

    Private Shared Function IsNull(ByVal v As Object) As Boolean
        Return v Is Nothing OrElse TypeOf v Is DBNull
    End Function

    Private Shared Function IsNumber(ByVal v As Object) As Boolean
        Return TypeOf v Is Long OrElse TypeOf v Is Double
    End Function

    Public Shared Function AsText(ByVal v As Object) As String
        Return Convert.ToString(v, CultureInfo.InvariantCulture)
    End Function
End Class
