' Stand-in for SQL Server Compact's command (System.Data.SqlServerCe). The T-SQL that the code
' writes runs on SQLite: Translate turns the few forms SQLite lacks into SQLite's own.
Public Class SqlCeCommand
    Implements IDisposable

    Public Property CommandText As String
    Public ReadOnly Property Parameters As New SqlCeParameterCollection
    Private ReadOnly oConnection As SqlCeConnection

    Public Sub New(ByVal commandText As String, ByVal connection As SqlCeConnection)
        Me.CommandText = commandText
        oConnection = connection
    End Sub

    ' SQLite's transaction belongs to the connection, so a command of an open transaction joins it.
    Public Sub New(ByVal commandText As String, ByVal connection As SqlCeConnection, ByVal transaction As SqlCeTransaction)
        Me.New(commandText, connection)
    End Sub

    Public Sub Prepare()
    End Sub

    Public Function ExecuteNonQuery() As Integer
        Return Command().ExecuteNonQuery()
    End Function

    Public Function ExecuteScalar() As Object
        Return Command().ExecuteScalar()
    End Function

    Public Function ExecuteReader() As SqlCeDataReader
        Return New SqlCeDataReader(Command().ExecuteReader())
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

    Private Function Command() As SqliteCommand
        Dim cmd As SqliteCommand = oConnection.Inner.CreateCommand()
        cmd.CommandText = Translate(CommandText)
        For Each p As SqlCeParameter In Parameters
            Dim pattern As Boolean = TypeOf p.Value Is String AndAlso Regex.IsMatch(cmd.CommandText, "\bGLOB\s+" & Regex.Escape(p.ParameterName) & "\b", RegexOptions.IgnoreCase)
            cmd.Parameters.Add(New SqliteParameter(p.ParameterName, If(pattern, Glob(p.Value), If(p.Value, DBNull.Value))))
        Next
        Return cmd
    End Function

    ' T-SQL's LIKE (as GLOB), GETDATE(), INFORMATION_SCHEMA.TABLES, EXEC sp_rename, IDENTITY(1,1),
    ' "SET [table].[column]" in UPDATE, and text columns that compare without regard to case in tables
    ' made at run time.
    Friend Shared Function Translate(ByVal sql As String) As String
        ' String literals are matched whole, so that a LIKE inside one stays as it is.
        sql = Regex.Replace(sql, "'(?:[^']|'')*'|\bLIKE\s+('(?:[^']|'')*'|@\w+)", Function(m) If(Not m.Groups(1).Success, m.Value, "GLOB " & If(m.Groups(1).Value.StartsWith("@"), m.Groups(1).Value, "'" & Glob(m.Groups(1).Value.Substring(1, m.Groups(1).Length - 2).Replace("''", "'")).Replace("'", "''") & "'")), RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "\bGETDATE\s*\(\s*\)", "datetime('now','localtime')", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "\bINFORMATION_SCHEMA\.TABLES\b", "(SELECT name COLLATE NOCASE AS TABLE_NAME FROM sqlite_master WHERE type='table' AND name NOT LIKE 'sqlite%')", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "^\s*EXEC\s+sp_rename\s+'((?:[^']|'')*)'\s*,\s*'((?:[^']|'')*)'\s*$", Function(m) "ALTER TABLE [" & m.Groups(1).Value.Replace("''", "'") & "] RENAME TO [" & m.Groups(2).Value.Replace("''", "'") & "]", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "\bIDENTITY\s*\(\s*\d+\s*,\s*\d+\s*\)(\s+PRIMARY\s+KEY)?", "INTEGER PRIMARY KEY AUTOINCREMENT", RegexOptions.IgnoreCase)
        Dim update As Match = Regex.Match(sql, "^\s*UPDATE\s+(\[[^\]]+\]|\w+)", RegexOptions.IgnoreCase)
        If update.Success Then
            sql = Regex.Replace(sql, "(?<=[\s,])(" & Regex.Escape(update.Groups(1).Value) & "|\[" & Regex.Escape(update.Groups(1).Value.Trim("["c, "]"c)) & "\])\.", "", RegexOptions.IgnoreCase)
        End If
        If Regex.IsMatch(sql, "^\s*(CREATE|ALTER)\s+TABLE\b", RegexOptions.IgnoreCase) Then
            sql = Regex.Replace(sql, "\[[^\]]*\]|\b(n?varchar\s*\(\s*\d+\s*\)|n?char\s*\(\s*\d+\s*\)|n?text\b)", Function(m) If(m.Groups(1).Success, m.Value & " COLLATE NOCASE", m.Value), RegexOptions.IgnoreCase)
        End If
        Return sql
    End Function

    ' T-SQL's LIKE pattern as SQLite's GLOB pattern, done by SQLite itself (a function of managed code
    ' that SQLite calls back would not live through an app domain restart of the web host): "%" and "_"
    ' wildcards, "[...]" or "[^...]" character sets, and letters in either case.
    Private Shared Function Glob(ByVal pattern As String) As String
        Dim result As String = ""
        Dim i As Integer = 0
        Do While i < pattern.Length
            Dim c As Char = pattern(i)
            Dim close As Integer = pattern.IndexOf("]"c, Math.Min(i + 2, pattern.Length))
            If c = "%"c Then
                result &= "*"
            ElseIf c = "_"c Then
                result &= "?"
            ElseIf c = "["c And close > 0 Then
                Dim charSet As String = pattern.Substring(i + 1, close - i - 1)
                If charSet.StartsWith("^") Then
                    result &= "[^" & Cases(charSet.Substring(1)) & "]"
                Else
                    result &= "[" & Cases(charSet) & "]"
                End If
                i = close
            ElseIf c = "*"c Or c = "?"c Or c = "["c Or Cases(c) <> c Then
                result &= "[" & Cases(c) & "]"
            Else
                result &= c
            End If
            i += 1
        Loop
        Return result
    End Function

    ' A set's members with their other cases: "a" gives "aA", "a-c" gives "a-cA-C".
    Private Shared Function Cases(ByVal members As String) As String
        Return Regex.Replace(members, ".-.|.", Function(m) m.Value & If(m.Value.ToUpperInvariant() = m.Value, "", m.Value.ToUpperInvariant()) & If(m.Value.ToLowerInvariant() = m.Value, "", m.Value.ToLowerInvariant()), RegexOptions.Singleline)
    End Function

End Class

Public Class SqlCeParameter

    Public Property ParameterName As String
    Public Property Value As Object

    Public Sub New(ByVal parameterName As String, ByVal value As Object)
        Me.ParameterName = parameterName
        Me.Value = value
    End Sub

End Class

Public Class SqlCeParameterCollection
    Inherits Collections.ObjectModel.Collection(Of SqlCeParameter)

    Public Overloads Function Add(ByVal parameter As SqlCeParameter) As SqlCeParameter
        MyBase.Add(parameter)
        Return parameter
    End Function

    Public Overloads Function Add(ByVal parameterName As String, ByVal type As SqlDbType) As SqlCeParameter
        Return Add(New SqlCeParameter(parameterName, Nothing))
    End Function

    Public Function AddWithValue(ByVal parameterName As String, ByVal value As Object) As SqlCeParameter
        Return Add(New SqlCeParameter(parameterName, value))
    End Function

End Class
