' Stand-in for SQL Server Compact's data reader (System.Data.SqlServerCe) over a SQLite reader. It
' gives values as SQL Server Compact types them: BIT as Boolean (also when stored as "True"/"False"
' text), DATETIME as Date (also when stored as text in the current culture), and the type names
' NVARCHAR, NTEXT, BIT, INT, BIGINT, FLOAT, DATETIME. Columns are found by name in any case.
Public Class SqlCeDataReader

    Private ReadOnly oInner As SqliteDataReader

    Friend Sub New(ByVal inner As SqliteDataReader)
        oInner = inner
    End Sub

    ' A reader read to its end is closed, so that readers the code leaves open do not hold SQLite's
    ' statement and block a later change of the table's schema.
    Public Function Read() As Boolean
        If oInner.IsClosed Then Return False
        Read = oInner.Read()
        If Not Read Then oInner.Close()
    End Function

    Public Sub Close()
        oInner.Close()
    End Sub

    Public ReadOnly Property FieldCount As Integer
        Get
            Return oInner.FieldCount
        End Get
    End Property

    Public Function GetName(ByVal i As Integer) As String
        Return oInner.GetName(i)
    End Function

    Public Function GetSchemaTable() As DataTable
        Return oInner.GetSchemaTable()
    End Function

    Public Function GetDataTypeName(ByVal i As Integer) As String
        Dim sType As String = UCase(Regex.Replace(oInner.GetDataTypeName(i), "\(.*", "")).Trim()
        Select Case sType
            Case "TEXT", "NTEXT" : Return "NTEXT"
            Case "VARCHAR", "NVARCHAR", "CHAR", "NCHAR" : Return "NVARCHAR"
            Case "INTEGER" : Return "INT"
            Case "DOUBLE", "REAL" : Return "FLOAT"
        End Select
        Return sType
    End Function

    Default Public ReadOnly Property Item(ByVal name As String) As Object
        Get
            Return Item(oInner.GetOrdinal(name))
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal i As Integer) As Object
        Get
            If oInner.IsDBNull(i) Then Return DBNull.Value
            Dim sText As String = Nothing
            Try
                sText = oInner.GetString(i)
            Catch ex As InvalidCastException
                ' The value is stored as a number.
            End Try
            Select Case GetDataTypeName(i)
                Case "BIT" : If sText IsNot Nothing Then Return CBool(sText)
                Case "DATETIME"
                    If IsDate(sText) Then Return CDate(sText)
                    If sText IsNot Nothing AndAlso Text.RegularExpressions.Regex.IsMatch(sText, "^\d{8}$") Then Return Date.ParseExact(sText, "yyyyMMdd", Globalization.CultureInfo.InvariantCulture) ' a 'yyyyMMdd' literal, which SQL Server takes as a date
            End Select
            Return If(sText, oInner.GetValue(i))
        End Get
    End Property

End Class
