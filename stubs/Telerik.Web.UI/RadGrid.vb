' Stand-in for Telerik.Web.UI's RadGrid: a plain table bound to its DataSource, with row selection and sorting by postback.
Public Enum GridSortOrder
    None = 0
    Ascending = 1
    Descending = 2
End Enum

Public Class GridSortExpression
    Public Property FieldName As String = ""
    Public Property SortOrder As GridSortOrder = GridSortOrder.Ascending
End Class

Public Class GridSortExpressionCollection
    Inherits List(Of GridSortExpression)
    Public Sub AddSortExpression(expression As GridSortExpression)
        RemoveAll(Function(x) String.Equals(x.FieldName, expression.FieldName, StringComparison.OrdinalIgnoreCase))
        Add(expression)
    End Sub
    ' The sort in DataView form, e.g. "[name] ASC".
    Friend Function ToSortString() As String
        Return String.Join(",", Where(Function(x) x.SortOrder <> GridSortOrder.None).Select(Function(x) "[" & x.FieldName & "] " & If(x.SortOrder = GridSortOrder.Descending, "DESC", "ASC")))
    End Function
End Class

Public Class GridColumn
    Private unique As String = ""
    Public Overridable Property UniqueName As String
        Get
            Return unique
        End Get
        Set(value As String)
            unique = value
        End Set
    End Property
    Public Property HeaderText As String = ""
    Public Property Visible As Boolean = True
    Public Property SortExpression As String = ""
End Class

Public Class GridBoundColumn
    Inherits GridColumn
    Public Property DataField As String = ""
    Public Property DataFormatString As String = ""
    Public Property HtmlEncode As Boolean
    Public Overrides Property UniqueName As String
        Get
            Return If(MyBase.UniqueName = "", DataField, MyBase.UniqueName)
        End Get
        Set(value As String)
            MyBase.UniqueName = value
        End Set
    End Property
End Class

<ParseChildren(True)>
Public Class GridTableView
    Public ReadOnly Property Columns As New Collection(Of GridColumn)
    Public ReadOnly Property SortExpressions As New GridSortExpressionCollection
    Public ReadOnly Property Items As New List(Of GridDataItem)

    Public Function GetColumn(uniqueName As String) As GridColumn
        Return Columns.FirstOrDefault(Function(c) String.Equals(c.UniqueName, uniqueName, StringComparison.OrdinalIgnoreCase))
    End Function
End Class

' A data row; Cells(0) and Cells(1) stand for the grid's expand and row-indicator columns, so the first data column is Cells(2).
Public Class GridDataItem
    Inherits TableRow
    Private ReadOnly grid As RadGrid
    Private isSelected As Boolean
    Public Property DataItem As Object
    Public ReadOnly Property ItemIndex As Integer

    Friend Sub New(owner As RadGrid, index As Integer, texts As IEnumerable(Of String))
        grid = owner
        ItemIndex = index
        For Each t In {"", ""}.Concat(texts)
            Cells.Add(New TableCell With {.Text = t})
        Next
    End Sub

    Public Property Selected As Boolean
        Get
            Return isSelected
        End Get
        Set(value As Boolean)
            If value AndAlso Not grid.AllowMultiRowSelection Then grid.Items.ForEach(Sub(i) i.isSelected = False)
            isSelected = value
        End Set
    End Property
End Class

Public Class GridSortCommandEventArgs
    Inherits EventArgs
    Public ReadOnly Property SortExpression As String
    Public ReadOnly Property NewSortOrder As GridSortOrder
    Public Property Canceled As Boolean
    Public Sub New(expression As String, order As GridSortOrder)
        SortExpression = expression
        NewSortOrder = order
    End Sub
End Class

Public Delegate Sub GridSortCommandEventHandler(sender As Object, e As GridSortCommandEventArgs)

<ParseChildren(True)>
Public Class RadGrid
    Inherits RadWebControl
    Implements IPostBackDataHandler, IPostBackEventHandler
    Private postedSelection As Integer()
    Private source As Object
    Private unbound As Boolean
    Private loaded As Boolean
    Public ReadOnly Property MasterTableView As New GridTableView
    Public Property AllowSorting As Boolean
    Public Property AllowMultiRowSelection As Boolean
    Public Event SortCommand As GridSortCommandEventHandler

    Public Sub New()
        MyBase.New(HtmlTextWriterTag.Div)
    End Sub

    ' Set on a first load, or by a postback's event handler (after the page's Load), it is bound before rendering.
    Public Property DataSource As Object
        Get
            Return source
        End Get
        Set(value As Object)
            source = value
            unbound = Not Page.IsPostBack OrElse loaded
        End Set
    End Property

    Public ReadOnly Property Items As List(Of GridDataItem)
        Get
            Return MasterTableView.Items
        End Get
    End Property

    Public ReadOnly Property SelectedItems As List(Of GridDataItem)
        Get
            Return Items.Where(Function(i) i.Selected).ToList()
        End Get
    End Property

    Public ReadOnly Property SelectedIndexes As List(Of String)
        Get
            Return SelectedItems.Select(Function(i) i.ItemIndex.ToString()).ToList()
        End Get
    End Property

    Public Sub Rebind()
        DataBind()
    End Sub

    ' Builds the rows from DataSource (a DataSet's first table, a table, a view or any list), sorted by SortExpressions.
    Public Overrides Sub DataBind()
        Dim source As Object = DataSource
        If TypeOf source Is Data.DataSet Then source = CType(source, Data.DataSet).Tables(0)
        If TypeOf source Is Data.DataTable Then source = New Data.DataView(CType(source, Data.DataTable))
        If TypeOf source Is Data.DataView Then
            Dim view = CType(source, Data.DataView)
            view.Sort = MasterTableView.SortExpressions.ToSortString()
            ' Here columns are generated only when none are declared, while the real grid, whose
            ' AutoGenerateColumns defaults to true, adds generated columns to declared ones unless
            ' it is set to false.
            If MasterTableView.Columns.Count = 0 Then
                For Each c As Data.DataColumn In view.Table.Columns
                    MasterTableView.Columns.Add(New GridBoundColumn With {.DataField = c.ColumnName, .HeaderText = c.ColumnName})
                Next
            End If
        End If
        Items.Clear()
        For Each row In CType(source, IEnumerable)
            Items.Add(New GridDataItem(Me, Items.Count, MasterTableView.Columns.Select(Function(c) CellText(c, row))) With {.DataItem = row})
        Next
        ApplySelection()
        unbound = False
    End Sub

    Private Shared Function CellText(column As GridColumn, row As Object) As String
        Dim col = TryCast(column, GridBoundColumn)
        If col Is Nothing OrElse col.DataField = "" Then Return "&nbsp;"
        Dim value = DataBinder.Eval(row, col.DataField)
        Dim text = If(col.DataFormatString = "" OrElse IsDBNull(value), Convert.ToString(value), String.Format(col.DataFormatString, value))
        If col.HtmlEncode Then text = HttpUtility.HtmlEncode(text)
        Return If(text = "", "&nbsp;", text)
    End Function

    Private Sub ApplySelection()
        If postedSelection Is Nothing Then Return
        For Each i In Items
            i.Selected = postedSelection.Contains(i.ItemIndex)
        Next
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        loaded = True
    End Sub

    ' Binds when DataSource was set and not bound since; otherwise a postback keeps the rows of the view state.
    Protected Overrides Sub OnPreRender(e As EventArgs)
        MyBase.OnPreRender(e)
        If unbound AndAlso DataSource IsNot Nothing Then DataBind()
    End Sub

    Protected Overrides Function SaveViewState() As Object
        Return New Object() {MyBase.SaveViewState(),
            Items.Select(Function(i) New Object() {i.Visible, i.Cells.Cast(Of TableCell).Skip(2).Select(Function(c) c.Text).ToArray()}).ToArray(),
            MasterTableView.Columns.Select(Function(c) New Object() {c.Visible, c.HeaderText, c.UniqueName}).ToArray(),
            MasterTableView.SortExpressions.Select(Function(s) New Object() {s.FieldName, CInt(s.SortOrder)}).ToArray()}
    End Function

    Protected Overrides Sub LoadViewState(savedState As Object)
        Dim state = CType(savedState, Object())
        MyBase.LoadViewState(state(0))
        For Each row As Object() In CType(state(1), Object())
            Items.Add(New GridDataItem(Me, Items.Count, CType(row(1), String())) With {.Visible = row(0)})
        Next
        Dim columns = CType(state(2), Object())
        For i = 0 To columns.Length - 1
            If i = MasterTableView.Columns.Count Then MasterTableView.Columns.Add(New GridBoundColumn With {.DataField = columns(i)(2)})
            MasterTableView.Columns(i).Visible = columns(i)(0)
            MasterTableView.Columns(i).HeaderText = columns(i)(1)
        Next
        For Each s As Object() In CType(state(3), Object())
            MasterTableView.SortExpressions.Add(New GridSortExpression With {.FieldName = s(0), .SortOrder = s(1)})
        Next
    End Sub

    ' The hidden field holds the selected row indexes, e.g. "0,3".
    Public Function LoadPostData(postDataKey As String, postCollection As NameValueCollection) As Boolean Implements IPostBackDataHandler.LoadPostData
        postedSelection = (postCollection(postDataKey) & "").Split({","c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(s) CInt(s)).ToArray()
        ApplySelection()
        Return False
    End Function

    Public Sub RaisePostDataChangedEvent() Implements IPostBackDataHandler.RaisePostDataChangedEvent
    End Sub

    ' "sort:<UniqueName>" from a header link.
    Public Sub RaisePostBackEvent(eventArgument As String) Implements IPostBackEventHandler.RaisePostBackEvent
        Dim column = MasterTableView.GetColumn(eventArgument.Substring(5))
        Dim field = If(column.SortExpression <> "", column.SortExpression, TryCast(column, GridBoundColumn)?.DataField)
        Dim current = MasterTableView.SortExpressions.FirstOrDefault()
        ' Each click here only flips between Ascending and Descending, while the real grid, with
        ' its default AllowNaturalSort, goes from Descending back to no sort on the next click.
        Dim order = If(current IsNot Nothing AndAlso current.FieldName = field AndAlso current.SortOrder = GridSortOrder.Ascending, GridSortOrder.Descending, GridSortOrder.Ascending)
        Dim args As New GridSortCommandEventArgs(field, order)
        RaiseEvent SortCommand(Me, args)
        If args.Canceled Then Return
        MasterTableView.SortExpressions.Clear()
        MasterTableView.SortExpressions.Add(New GridSortExpression With {.FieldName = field, .SortOrder = order})
        If DataSource IsNot Nothing Then DataBind()
    End Sub

    Protected Overrides Sub RenderContents(writer As HtmlTextWriter)
        Dim columns = MasterTableView.Columns.Where(Function(c) c.Visible).ToList()
        writer.Write("<input type=""hidden"" id=""" & ClientID & "_sel"" name=""" & UniqueID & """ value=""" & String.Join(",", SelectedIndexes) & """/>")
        writer.Write("<table class=""rgMasterTable"" style=""width:100%""><thead><tr>")
        For Each c In columns
            Dim text = c.HeaderText
            If AllowSorting AndAlso (c.SortExpression <> "" OrElse TypeOf c Is GridBoundColumn) Then text = "<a href=""" & HttpUtility.HtmlAttributeEncode(Page.ClientScript.GetPostBackClientHyperlink(Me, "sort:" & c.UniqueName)) & """>" & text & "</a>"
            writer.Write("<th class=""rgHeader"">" & text & "</th>")
        Next
        writer.Write("</tr></thead><tbody>")
        For Each item In Items.Where(Function(i) i.Visible)
            writer.Write("<tr data-index=""" & item.ItemIndex & """ class=""" & If(item.ItemIndex Mod 2 = 0, "rgRow", "rgAltRow") & If(item.Selected, " rgSelectedRow", "") & """>")
            For Each c In columns
                writer.Write("<td>" & item.Cells(MasterTableView.Columns.IndexOf(c) + 2).Text & "</td>")
            Next
            writer.Write("</tr>")
        Next
        writer.Write("</tbody></table>")
    End Sub

    Protected Overrides Sub Render(writer As HtmlTextWriter)
        MyBase.Render(writer)
        writer.Write(Client.Init("grid", ClientID, AllowMultiRowSelection, MasterTableView.Columns.Where(Function(c) c.Visible).Select(Function(c) c.UniqueName).ToArray()))
    End Sub
End Class
