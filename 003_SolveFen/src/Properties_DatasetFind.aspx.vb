Imports System.Data.OleDb
Imports System.Data.SqlServerCe
Partial Public Class Properties_DatasetFind
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Handles Load but does no server-side work.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub

End Class
