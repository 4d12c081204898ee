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

    Public Sub Prepare()
    End Sub

    Public Function ExecuteNonQuery() As Integer
        Return Command().ExecuteNonQuery()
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
            cmd.Parameters.Add(New SqliteParameter(p.ParameterName, If(p.Value, DBNull.Value)))
        Next
        Return cmd
    End Function

    ' GETDATE(), INFORMATION_SCHEMA.TABLES, EXEC sp_rename, IDENTITY(1,1), "SET [table].[column]" in
    ' UPDATE, and text columns that compare without regard to case in tables made at run time.
    Friend Shared Function Translate(ByVal sql As String) As String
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
