' Stand-in for the Access Database Engine (ACE OLE DB provider), compiled into TelviVik off Windows only.
' The .mdb files are SQLite files here (made from src/Schema); System.Data.SQLite runs them. Each Jet SQL
' statement is rewritten into SQLite's dialect before it runs, so that it does what Jet does with it.
' Only the members that TelviVik calls are here.
Imports System.Data.SQLite
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Implements IDisposable

        Friend ReadOnly Inner As SQLiteConnection
        Private ReadOnly dataSource As String

        Public Sub New(connectionString As String)
            Dim provider As String = Regex.Match(connectionString, "Provider=([^;]*)", RegexOptions.IgnoreCase).Groups(1).Value
            If provider = "" Then
                Throw New ArgumentException("An OLE DB Provider was not specified in the ConnectionString.")
            ElseIf Not provider.StartsWith("Microsoft.ACE.OLEDB.", StringComparison.OrdinalIgnoreCase) Then
                Throw New InvalidOperationException($"The '{provider}' provider is not registered on the local machine.")
            End If
            dataSource = Regex.Match(connectionString, "Data Source=([^;]*)", RegexOptions.IgnoreCase).Groups(1).Value
            Inner = New SQLiteConnection("Data Source=" & dataSource & ";FailIfMissing=True")
        End Sub

        Public Sub Open()
            ' In this stub a missing database file throws FileNotFoundException, whereas the ACE
            ' provider reports it as an OleDbException, so a Catch for OleDbException does not see
            ' it here.
            If Not File.Exists(dataSource) Then Throw New FileNotFoundException($"Could not find file '{dataSource}'.")
            Inner.Open()
            JetSql.BindFunctions(Inner)
        End Sub

        Public ReadOnly Property State As ConnectionState
            Get
                Return Inner.State
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            Inner.Dispose()
        End Sub
    End Class

    Public Class OleDbParameterCollection
        Friend ReadOnly Values As New List(Of Object)

        ' OLE DB parameters are positional: the name is not used, the order of adding is.
        Public Sub AddWithValue(parameterName As String, value As Object)
            ' This AddWithValue returns nothing, whereas the library's returns the new
            ' OleDbParameter.
            Values.Add(value)
        End Sub
    End Class

    Public Class OleDbCommand
        Implements IDisposable

        Private ReadOnly sql As String
        Private ReadOnly connection As OleDbConnection
        Public ReadOnly Property Parameters As New OleDbParameterCollection()

        Public Sub New(sql As String, connection As OleDbConnection)
            Me.sql = sql
            Me.connection = connection
        End Sub

        Private Function Prepare() As SQLiteCommand
            Dim command As New SQLiteCommand(JetSql.ToSQLite(sql, connection.Inner), connection.Inner)
            For Each value As Object In Parameters.Values
                command.Parameters.Add(New SQLiteParameter() With {.Value = JetSql.ToStored(value)})
            Next
            Return command
        End Function

        Public Function ExecuteNonQuery() As Integer
            Using command As SQLiteCommand = Prepare()
                Return command.ExecuteNonQuery()
            End Using
        End Function

        Public Function ExecuteScalar() As Object
            Using command As SQLiteCommand = Prepare()
                Return command.ExecuteScalar()
            End Using
        End Function

        Public Function ExecuteReader() As OleDbDataReader
            Dim command As SQLiteCommand = Prepare()
            Return New OleDbDataReader(command, command.ExecuteReader())
        End Function

        ''' <summary>
        ''' The body is empty: unlike the library's, this Dispose releases nothing. Each Execute
        ''' call makes and disposes its own SQLiteCommand, and the command behind ExecuteReader is
        ''' disposed together with the returned reader.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class OleDbDataReader
        Implements IDisposable

        Private ReadOnly command As SQLiteCommand
        Private ReadOnly reader As SQLiteDataReader

        Friend Sub New(command As SQLiteCommand, reader As SQLiteDataReader)
            Me.command = command
            Me.reader = reader
        End Sub

        Public Function Read() As Boolean
            Return reader.Read()
        End Function

        Default Public ReadOnly Property Item(ordinal As Integer) As Object
            Get
                Return reader.GetValue(ordinal)
            End Get
        End Property

        Public ReadOnly Property FieldCount As Integer
            Get
                Return reader.FieldCount
            End Get
        End Property

        Public Function GetName(ordinal As Integer) As String
            Return reader.GetName(ordinal)
        End Function

        Public Function IsDBNull(ordinal As Integer) As Boolean
            Return reader.IsDBNull(ordinal)
        End Function

        Public Function GetValue(ordinal As Integer) As Object
            Return reader.GetValue(ordinal)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            reader.Dispose()
            command.Dispose()
        End Sub
    End Class

    Public Class OleDbDataAdapter
        Implements IDisposable

        Private ReadOnly sql As String
        Private ReadOnly connection As OleDbConnection

        Public Sub New(sql As String, connection As OleDbConnection)
            Me.sql = sql
            Me.connection = connection
        End Sub

        Public Function Fill(table As DataTable) As Integer
            Using command As New SQLiteCommand(JetSql.ToSQLite(sql, connection.Inner), connection.Inner),
                  adapter As New SQLiteDataAdapter(command)
                Return adapter.Fill(table)
            End Using
        End Function

        ''' <summary>
        ''' The body is empty: unlike the library's adapter, this one holds nothing to release,
        ''' because Fill disposes its own command and adapter.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>
    ''' Rewrites Jet SQL into SQLite SQL, and gives SQLite the Jet functions that the program's SQL uses.
    ''' A statement is a list of tokens, in which a bracketed part is a nested list.
    ''' </summary>
    Friend Module JetSql
        Private Const StoredDateFormat As String = "yyyy-MM-dd HH:mm:ss"
        Private ReadOnly TokenPattern As New Regex("'(?:[^']|'')*'|""(?:[^""]|"""")*""|\[[^\]]*\]|[A-Za-z_][A-Za-z0-9_]*|\d+(?:\.\d+)?|<>|<=|>=|\S")
        ' An operand of & ends at these.
        Private ReadOnly Boundaries As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            ",", ";", "=", "<>", "<", ">", "<=", ">=", "AS", "AND", "OR", "NOT", "IS", "IN", "LIKE",
            "SELECT", "FROM", "WHERE", "ON", "SET", "INTO", "VALUES", "GROUP", "ORDER", "BY", "HAVING", "JOIN"}
        ' Jet reads a date written as text day first.
        Private ReadOnly DateFormats As String() = {
            "yyyy-MM-dd HH:mm:ss.FFFFFFF", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-ddTHH:mm:ss.FFFFFFF", "yyyy-MM-dd",
            "d-M-yyyy", "d/M/yyyy", "d.M.yyyy", "d-M-yyyy H:mm:ss", "d/M/yyyy H:mm:ss", "d-M-yyyy H:mm", "d/M/yyyy H:mm"}

        Friend Function ToSQLite(sql As String, connection As SQLiteConnection) As String
            Dim tokens As IEnumerator(Of String) = TokenPattern.Matches(sql).Cast(Of Match)().Select(Function(m) m.Value).GetEnumerator()
            Dim items As List(Of Object) = JoinConcats(Parse(tokens))
            If items.Count = 0 Then Return sql
            Dim last As Integer = If(";".Equals(items(items.Count - 1)), items.Count - 1, items.Count)

            ' SELECT TOP n ... becomes ... LIMIT n.
            Dim top As Integer = IndexOfWord(items, "TOP")
            If top > 0 AndAlso IsWord(items(top - 1), "SELECT") Then
                ' Jet's TOP n also returns the rows tied with the nth row of the ORDER BY, whereas
                ' LIMIT n returns exactly n rows. In TOP n PERCENT only n is moved, and PERCENT
                ' stays in the statement.
                items.InsertRange(last, {"LIMIT", items(top + 1)})
                items.RemoveRange(top, 2)
            End If

            ' SELECT ... INTO T FROM ... becomes CREATE TABLE T AS SELECT ... FROM ...
            Dim into As Integer = IndexOfWord(items, "INTO")
            If IsWord(items(0), "SELECT") AndAlso into > 0 Then
                Dim table As Object = items(into + 1)
                items.RemoveRange(into, 2)
                ' SQLite's CREATE TABLE AS gives each column only an affinity type such as TEXT,
                ' NUM, INT or REAL, so a copied date column is no longer found by GetDateColumns.
                ' Jet's SELECT INTO keeps the Date/Time field type.
                items.InsertRange(0, {"CREATE", "TABLE", table, "AS"})
            End If

            If IsWord(items(0), "UPDATE") Then items = RewriteUpdate(items, connection)
            Return Render(items)
        End Function

        ' UPDATE <join tree> SET T.c = e, ... [WHERE w] becomes an UPDATE of T FROM a query over the join
        ' tree, in which T carries its rowid. A value set into a Date/Time column is converted as Jet does.
        Private Function RewriteUpdate(items As List(Of Object), connection As SQLiteConnection) As List(Of Object)
            Dim setAt As Integer = IndexOfWord(items, "SET")
            Dim whereAt As Integer = IndexOfWord(items, "WHERE")
            Dim endAt As Integer = If(";".Equals(items(items.Count - 1)), items.Count - 1, items.Count)
            Dim tree As List(Of Object) = items.GetRange(1, setAt - 1)
            Dim assignments As List(Of List(Of Object)) = SplitList(items.GetRange(setAt + 1, If(whereAt < 0, endAt, whereAt) - setAt - 1), ",")
            Dim where As List(Of Object) = If(whereAt < 0, New List(Of Object)(), items.GetRange(whereAt, endAt - whereAt))
            Dim joined As Boolean = tree.Count > 1
            Dim target As String = CStr(If(joined, assignments(0)(0), tree(0)))
            Dim dateColumns As HashSet(Of String) = GetDateColumns(connection, target)

            Dim result As New List(Of Object) From {"UPDATE", target, "SET"}
            Dim query As New List(Of Object) From {"SELECT", target, ".", "__rid", "AS", "rid"}
            For i As Integer = 0 To assignments.Count - 1
                Dim assignment As List(Of Object) = assignments(i)
                Dim equalsAt As Integer = assignment.IndexOf("=")
                Dim column As String = CStr(assignment(equalsAt - 1))
                Dim value As List(Of Object) = assignment.GetRange(equalsAt + 1, assignment.Count - equalsAt - 1)
                If joined Then
                    query.AddRange({",", New List(Of Object)(value), "AS", "v" & i})
                    value = New List(Of Object) From {"j", ".", "v" & i}
                End If
                If i > 0 Then result.Add(",")
                result.AddRange({column, "="})
                If dateColumns.Contains(column) Then result.AddRange({"JetDate", value}) Else result.AddRange(value)
            Next
            If Not joined Then
                result.AddRange(where)
            Else
                query.Add("FROM")
                query.AddRange(ReplaceTable(tree, target))
                query.AddRange(where)
                result.AddRange({"FROM", query, "AS", "j", "WHERE", target, ".", "rowid", "=", "j", ".", "rid"})
            End If
            Return result
        End Function

        ' The bare table T in a join tree becomes (SELECT rowid AS __rid, * FROM T) AS T.
        Private Function ReplaceTable(items As List(Of Object), table As String) As List(Of Object)
            Dim result As New List(Of Object)
            For i As Integer = 0 To items.Count - 1
                Dim group As List(Of Object) = TryCast(items(i), List(Of Object))
                If group IsNot Nothing Then
                    result.Add(ReplaceTable(group, table))
                ElseIf IsWord(items(i), table) AndAlso Not (i + 1 < items.Count AndAlso ".".Equals(items(i + 1))) Then
                    result.AddRange({New List(Of Object) From {"SELECT", "rowid", "AS", "__rid", ",", "*", "FROM", table}, "AS", table})
                Else
                    result.Add(items(i))
                End If
            Next
            Return result
        End Function

        Private Function GetDateColumns(connection As SQLiteConnection, table As String) As HashSet(Of String)
            Dim columns As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Using command As New SQLiteCommand("PRAGMA table_info(" & table & ")", connection),
                  reader As SQLiteDataReader = command.ExecuteReader()
                While reader.Read()
                    If reader("type").ToString().ToUpperInvariant().Contains("DATE") Then columns.Add(reader("name").ToString())
                End While
            End Using
            Return columns
        End Function

        ' Reads tokens up to the closing bracket of this level. "text" becomes 'text', Yes and No become 1 and 0.
        Private Function Parse(tokens As IEnumerator(Of String)) As List(Of Object)
            Dim items As New List(Of Object)
            While tokens.MoveNext()
                Dim token As String = tokens.Current
                If token = "(" Then
                    ' Left and Right are join words in SQLite, so the functions go by other names.
                    If items.Count > 0 AndAlso (IsWord(items.Last(), "LEFT") OrElse IsWord(items.Last(), "RIGHT")) Then items(items.Count - 1) = "Jet" & CStr(items.Last())
                    items.Add(Parse(tokens))
                ElseIf token = ")" Then
                    Return items
                ElseIf token.StartsWith("""") Then
                    items.Add("'" & token.Substring(1, token.Length - 2).Replace("""""", """").Replace("'", "''") & "'")
                ElseIf IsWord(token, "YES") OrElse IsWord(token, "NO") Then
                    ' Jet evaluates Yes as -1, while this stub writes 1.
                    items.Add(If(IsWord(token, "YES"), "1", "0"))
                Else
                    items.Add(token)
                End If
            End While
            Return items
        End Function

        ' A chain a & b & ... becomes concat(a, b, ...), which like Jet's & takes Null as empty.
        Private Function JoinConcats(items As List(Of Object)) As List(Of Object)
            Dim result As New List(Of Object)
            Dim operand As New List(Of Object)
            For Each item As Object In items
                Dim group As List(Of Object) = TryCast(item, List(Of Object))
                If group IsNot Nothing Then
                    operand.Add(JoinConcats(group))
                ElseIf Boundaries.Contains(CStr(item)) Then
                    result.AddRange(Concat(operand))
                    result.Add(item)
                    operand.Clear()
                Else
                    operand.Add(item)
                End If
            Next
            result.AddRange(Concat(operand))
            Return result
        End Function

        Private Function Concat(operand As List(Of Object)) As List(Of Object)
            If Not operand.Contains("&") Then Return New List(Of Object)(operand)
            Return New List(Of Object) From {"concat", operand.Select(Function(item) If("&".Equals(item), ",", item)).ToList()}
        End Function

        Private Function SplitList(items As List(Of Object), separator As String) As List(Of List(Of Object))
            Dim parts As New List(Of List(Of Object)) From {New List(Of Object)()}
            For Each item As Object In items
                If separator.Equals(item) Then parts.Add(New List(Of Object)()) Else parts.Last().Add(item)
            Next
            Return parts
        End Function

        Private Function IndexOfWord(items As List(Of Object), word As String) As Integer
            Return items.FindIndex(Function(item) IsWord(item, word))
        End Function

        Private Function IsWord(item As Object, word As String) As Boolean
            Return TypeOf item Is String AndAlso String.Equals(CStr(item), word, StringComparison.OrdinalIgnoreCase)
        End Function

        Private Function Render(items As List(Of Object)) As String
            Return String.Join(" ", items.Select(Function(item) If(TypeOf item Is String, CStr(item), "(" & Render(CType(item, List(Of Object))) & ")")))
        End Function

        ' A parameter value as the engine stores it: dates as text that System.Data.SQLite reads back as a date.
        Friend Function ToStored(value As Object) As Object
            If TypeOf value Is DateTime Then Return CDate(value).ToString(StoredDateFormat, CultureInfo.InvariantCulture)
            Return If(value, DBNull.Value)
        End Function

        Private Function ToDate(value As Object, ByRef result As DateTime) As Boolean
            If TypeOf value Is DateTime Then
                result = CDate(value)
                Return True
            End If
            Return DateTime.TryParseExact(value.ToString().Trim(), DateFormats, CultureInfo.InvariantCulture, DateTimeStyles.None, result)
        End Function

        ' Jet date patterns: mm is the month and nn the minutes.
        Private Function FormatDate(value As DateTime, pattern As String) As String
            Dim netPattern As String = Regex.Replace(pattern, "yyyy|yy|mm|m|dd|d|hh|h|nn|n|ss|s|.",
                Function(m) If(m.Value.Length = 1 AndAlso Not "mdhns".Contains(m.Value), "\" & m.Value,
                    m.Value.Replace("m", "M").Replace("h", "H").Replace("n", "m")))
            Return value.ToString(netPattern, CultureInfo.InvariantCulture)
        End Function

        Friend Sub BindFunctions(connection As SQLiteConnection)
            Bind(connection, "Str", 1, Function(a) If(CDbl(a(0)) < 0, "", " ") & Convert.ToString(a(0), CultureInfo.InvariantCulture))
            Bind(connection, "JetLeft", 2, Function(a) a(0).ToString().Substring(0, Math.Min(CInt(a(1)), a(0).ToString().Length)))
            Bind(connection, "JetRight", 2, Function(a) a(0).ToString().Substring(a(0).ToString().Length - Math.Max(0, Math.Min(CInt(a(1)), a(0).ToString().Length))))
            Bind(connection, "Len", 1, Function(a) a(0).ToString().Length)
            Bind(connection, "LCase", 1, Function(a) a(0).ToString().ToLowerInvariant())
            Bind(connection, "Format", 2, Function(a)
                                              Dim d As DateTime
                                              Return If(ToDate(a(0), d), FormatDate(d, a(1).ToString()), a(0).ToString())
                                          End Function)
            Bind(connection, "JetDate", 1, Function(a)
                                               Dim d As DateTime
                                               Return If(ToDate(a(0), d), CObj(d.ToString(StoredDateFormat, CultureInfo.InvariantCulture)), DBNull.Value)
                                           End Function)
        End Sub

        ' Like Jet's functions, each gives Null for a Null first argument.
        Private Sub Bind(connection As SQLiteConnection, name As String, argumentCount As Integer, body As Func(Of Object(), Object))
            connection.BindFunction(New SQLiteFunctionAttribute(name, argumentCount, FunctionType.Scalar), New JetFunction(body))
        End Sub

        Private Class JetFunction
            Inherits SQLiteFunction

            Private ReadOnly body As Func(Of Object(), Object)

            Public Sub New(body As Func(Of Object(), Object))
                Me.body = body
            End Sub

            Public Overrides Function Invoke(args() As Object) As Object
                If args(0) Is Nothing OrElse TypeOf args(0) Is DBNull Then Return DBNull.Value
                Return body(args)
            End Function
        End Class
    End Module

End Namespace
