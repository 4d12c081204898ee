' Stand-in for SQL Server Compact's connection (System.Data.SqlServerCe), which runs only on Windows.
' A .sdf file here is a SQLite database, opened through Mono.Data.Sqlite.
Public Class SqlCeConnection
    Implements IDisposable

    Friend Inner As SqliteConnection
    Private ReadOnly sPath As String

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

    Public Function BeginTransaction() As SqlCeTransaction
        Return New SqlCeTransaction(Inner.BeginTransaction())
    End Function

    Public Function CreateCommand() As SqlCeCommand
        Return New SqlCeCommand("", Me)
    End Function

End Class

Public Class SqlCeTransaction

    Private ReadOnly oInner As SqliteTransaction

    Friend Sub New(ByVal inner As SqliteTransaction)
        oInner = inner
    End Sub

    Public Sub Commit()
        oInner.Commit()
    End Sub

    Public Sub Rollback()
        oInner.Rollback()
    End Sub

End Class

Public Class SqlCeConnectionStringBuilder
    Inherits Common.DbConnectionStringBuilder

    Public Property DataSource As String
        Get
            Return CStr(Me("Data Source"))
        End Get
        Set(ByVal value As String)
            Me("Data Source") = value
        End Set
    End Property

End Class
