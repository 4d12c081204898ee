' Stand-in for SQL Server Compact's data reader (System.Data.SqlServerCe) over a SQLite reader. It
' gives values as SQL Server Compact types them: BIT as Boolean (also when stored as "True"/"False"
' text), DATETIME as Date (also when stored as text in the current culture), and the type names
' NVARCHAR, NTEXT, BIT, INT, BIGINT, FLOAT, DATETIME. Columns are found by name in any case.
' The rows are read when the reader is made and SQLite's statement is closed then, so readers the
' code leaves open hold no lock: they block neither writes on other connections (as in SQL Server
' Compact) nor a later change of the table's schema.
Public Class SqlCeDataReader

    Private ReadOnly sNames() As String
    Private ReadOnly sTypes() As String
    Private ReadOnly oSchema As DataTable
    Private ReadOnly oRows As New List(Of Object())
    Private iRow As Integer = -1

    Friend Sub New(ByVal inner As SqliteDataReader)
        Using inner
            ReDim sNames(inner.FieldCount - 1), sTypes(inner.FieldCount - 1)
            For i As Integer = 0 To inner.FieldCount - 1
                sNames(i) = inner.GetName(i)
                sTypes(i) = TypeName(inner.GetDataTypeName(i))
            Next
            oSchema = inner.GetSchemaTable()
            Do While inner.Read()
                Dim oValues(inner.FieldCount - 1) As Object
                For i As Integer = 0 To inner.FieldCount - 1
                    oValues(i) = Value(inner, i)
                Next
                oRows.Add(oValues)
            Loop
        End Using
    End Sub

    Public Function Read() As Boolean
        If iRow < oRows.Count Then iRow += 1
        Return iRow < oRows.Count
    End Function

    Public Sub Close()
        iRow = oRows.Count
    End Sub

    Public ReadOnly Property FieldCount As Integer
        Get
            Return sNames.Length
        End Get
    End Property

    Public Function GetName(ByVal i As Integer) As String
        Return sNames(i)
    End Function

    Public Function GetSchemaTable() As DataTable
        Return oSchema
    End Function

    Public Function GetDataTypeName(ByVal i As Integer) As String
        Return sTypes(i)
    End Function

    Private Shared Function TypeName(ByVal sSqliteType As String) As String
        Dim sType As String = UCase(Regex.Replace(sSqliteType, "\(.*", "")).Trim()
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
            For i As Integer = 0 To sNames.Length - 1
                If String.Equals(sNames(i), name, StringComparison.OrdinalIgnoreCase) Then Return Item(i)
            Next
            Throw New IndexOutOfRangeException(name)
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal i As Integer) As Object
        Get
            Return oRows(iRow)(i)
        End Get
    End Property

    Private Function Value(ByVal inner As SqliteDataReader, ByVal i As Integer) As Object
        If inner.IsDBNull(i) Then Return DBNull.Value
        Dim sText As String = Nothing
        Try
            sText = inner.GetString(i)
        Catch ex As InvalidCastException
            ' The value is stored as a number.
        End Try
        Select Case sTypes(i)
            Case "BIT" : If sText IsNot Nothing Then Return CBool(sText)
            Case "DATETIME"
                If IsDate(sText) Then Return CDate(sText)
                ' A 'yyyyMMdd' literal, which SQL Server takes as a date, is stored as a number: a year before 1000 loses its leading zeros.
                Dim sDigits As String = If(sText, CStr(inner.GetInt64(i)))
                If Regex.IsMatch(sDigits, "^\d{5,8}$") Then Return Date.ParseExact(sDigits.PadLeft(8, "0"c), "yyyyMMdd", Globalization.CultureInfo.InvariantCulture)
        End Select
        Return If(sText, inner.GetValue(i))
    End Function

End Class
