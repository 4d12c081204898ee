' Stand-in for SQL Server Compact's connection (System.Data.SqlServerCe), which runs only on Windows.
' A .sdf file here is a SQLite database, opened through Mono.Data.Sqlite; T-SQL's LIKE replaces SQLite's.
Public Class SqlCeConnection
    Implements IDisposable

    Friend Inner As SqliteConnection
    Private ReadOnly sPath As String

    Shared Sub New()
        SqliteFunction.RegisterFunction(GetType(TSqlLike))
    End Sub

    ' The connection string is "Data Source = <path>", the path written with "\".
    Public Sub New(ByVal connectionString As String)
        sPath = Trim(Mid(connectionString, InStr(connectionString, "=") + 1)).TrimEnd(";"c).Replace("\", "/")
    End Sub

    Public Sub Open()
        If Not IO.File.Exists(sPath) Then
            Throw New InvalidOperationException("The database file cannot be found. Check the path to the database. [ Data Source = " & sPath & " ]")
        End If
        ' Asked of the file's attributes: opening and closing the file here would drop the SQLite locks
        ' that other connections of this process hold on it.
        If New IO.FileInfo(sPath).IsReadOnly Then
            Throw New InvalidOperationException("Access to the database file is not allowed. [ File name = " & sPath & " ]")
        End If
        Inner = New SqliteConnection("Data Source=" & sPath)
        Inner.Open()
    End Sub

    Public Sub Close()
        If Inner IsNot Nothing Then Inner.Close()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Close()
    End Sub

    Public Function CreateCommand() As SqlCeCommand
        Return New SqlCeCommand("", Me)
    End Function

End Class

' T-SQL's LIKE: case-insensitive, "%" and "_" wildcards and "[...]" or "[^...]" character sets.
<SqliteFunction(Name:="LIKE", Arguments:=2, FuncType:=FunctionType.Scalar)>
Public Class TSqlLike
    Inherits SqliteFunction

    Public Overrides Function Invoke(ByVal args() As Object) As Object
        If IsDBNull(args(0)) Or IsDBNull(args(1)) Then Return DBNull.Value
        Dim pattern As String = args(0).ToString(), expression As String = "^"
        Dim i As Integer = 0
        Do While i < pattern.Length
            Dim c As Char = pattern(i)
            Dim close As Integer = pattern.IndexOf("]"c, Math.Min(i + 2, pattern.Length))
            If c = "%"c Then
                expression &= ".*"
            ElseIf c = "_"c Then
                expression &= "."
            ElseIf c = "["c And close > 0 Then
                Dim charSet As String = pattern.Substring(i + 1, close - i - 1)
                If charSet.StartsWith("^") Then
                    expression &= "[^" & Regex.Escape(charSet.Substring(1)) & "]"
                Else
                    expression &= "[" & Regex.Escape(charSet) & "]"
                End If
                i = close
            Else
                expression &= Regex.Escape(c)
            End If
            i += 1
        Loop
        Return If(Regex.IsMatch(args(1).ToString(), expression & "$", RegexOptions.IgnoreCase Or RegexOptions.Singleline), 1, 0)
    End Function

End Class
