' Stands in for the converter's browser layout: it lays the text of HTML out in lines of one font between
' a left and a right edge, starts lines at block elements and pages at page-break-before/after:always,
' and notes where the mapped elements and the bookmark elements fall.
Friend Class TextLayout
    ''' <summary>
    ''' Every line is 14 points tall and every word is measured in one font, unlike a browser, which
    ''' sizes lines by their fonts and CSS.
    ''' </summary>
    Const LineHeight As Single = 14
    ''' <summary>
    ''' Tags outside this list, such as section or article, flow inline here, where a browser would
    ''' start a new block for them.
    ''' </summary>
    Shared ReadOnly BlockTags As New HashSet(Of String)({"address", "blockquote", "body", "center", "dd", "div", "dl", "dt", "form",
        "h1", "h2", "h3", "h4", "h5", "h6", "hr", "li", "ol", "p", "pre", "table", "tr", "ul"})
    Shared ReadOnly SkippedTags As New HashSet(Of String)({"head", "script", "style", "title"})

    ' Lines of text (page from 0; x and top of line in points from the area's top-left corner)
    Public ReadOnly Runs As New List(Of TextRun)
    Public ReadOnly Mappings As New Dictionary(Of String, HtmlElementMapping)
    Public ReadOnly Bookmarks As New List(Of TextRun)
    Public MappedIds As New HashSet(Of String)
    Public BookmarkSelectors As String() = {}
    Public PageCount As Integer = 1

    Private ReadOnly pdf As Document, left, right, height As Single
    Private page As Integer, x, y As Single
    Private lineUsed, pageUsed, spaceDue As Boolean
    ' Mapped elements that wait for their first word
    Private ReadOnly pending As New List(Of HtmlElementPdfRectangle)

    Public Sub New(document As Document, left As Single, right As Single, height As Single)
        pdf = document
        Me.left = left
        Me.right = right
        Me.height = height
        x = left
    End Sub

    Public Sub Add(node As HtmlNode, Optional hidden As Boolean = False)
        If node.NodeType = HtmlNodeType.Text Then
            If hidden Then Return
            For Each part As Match In Regex.Matches(HtmlEntity.DeEntitize(node.InnerText), "[^ \t\r\n]+|[ \t\r\n]+")
                If Char.IsWhiteSpace(part.Value(0)) AndAlso part.Value(0) <> ChrW(160) Then spaceDue = True Else AddWord(part.Value)
            Next
            Return
        End If
        If node.NodeType = HtmlNodeType.Comment OrElse SkippedTags.Contains(node.Name) Then Return

        Dim style = node.GetAttributeValue("style", "").Replace(" ", "").ToLowerInvariant()
        Dim block = BlockTags.Contains(node.Name)
        If style.Contains("page-break-before:always") Then NewPage()
        If block Then NewLine()
        If node.Name = "br" Then
            lineUsed = True
            NewLine()
        End If
        If node.Name = "td" OrElse node.Name = "th" Then spaceDue = True
        ' An element of 1px height shows nothing, as does a hidden one.
        hidden = hidden OrElse style.Contains("display:none") OrElse style.Contains("visibility:hidden") OrElse Regex.IsMatch(style, "(^|;)height:1px")
        If IsBookmark(node) Then Bookmarks.Add(New TextRun With {.Page = page, .X = x, .Y = y, .Text = HtmlEntity.DeEntitize(node.InnerText).Trim()})

        Dim mark As HtmlElementPdfRectangle = Nothing
        If MappedIds.Contains(node.Id) AndAlso Not Mappings.ContainsKey(node.Id) Then
            mark = New HtmlElementPdfRectangle
            pending.Add(mark)
            Mappings(node.Id) = New HtmlElementMapping
            Mappings(node.Id).PdfRectangles.Add(mark)
        End If
        For Each child In node.ChildNodes
            Add(child, hidden)
        Next
        If mark IsNot Nothing Then
            If pending.Remove(mark) Then Place(mark)
            Dim start = mark.Rectangle
            mark.Rectangle = New RectangleF(start.X, start.Y, If(mark.PageIndex = page AndAlso start.Y = y, x, right) - start.X, LineHeight)
        End If

        If block Then NewLine()
        If style.Contains("page-break-after:always") Then NewPage()
    End Sub

    Private Sub AddWord(word As String)
        word = pdf.Printable(word)
        Dim width = pdf.Measure(word, Document.FontSize)
        Dim space = If(spaceDue AndAlso lineUsed, pdf.Measure(" ", Document.FontSize), 0)
        If lineUsed AndAlso x + space + width > right Then
            NewLine()
            space = 0
        End If
        x += space
        For Each mark In pending
            Place(mark)
        Next
        pending.Clear()

        If lineUsed Then
            Runs(Runs.Count - 1).Text &= If(space > 0, " ", "") & word
        Else
            Runs.Add(New TextRun With {.Page = page, .X = x, .Y = y, .Text = word})
        End If
        x += width
        lineUsed = True
        pageUsed = True
        spaceDue = False
    End Sub

    Private Sub Place(mark As HtmlElementPdfRectangle)
        mark.PageIndex = page
        mark.Rectangle = New RectangleF(x, y, 0, LineHeight)
    End Sub

    Private Sub NewLine()
        If lineUsed Then y += LineHeight
        x = left
        lineUsed = False
        spaceDue = False
        If y + LineHeight > height Then NewPage()
    End Sub

    Private Sub NewPage()
        If Not pageUsed Then Return
        page += 1
        PageCount = page + 1
        x = left
        y = 0
        lineUsed = False
        pageUsed = False
        spaceDue = False
    End Sub

    ' Selectors of the form TAG, TAG[attribute="value"] or [attribute="value"]
    Private Function IsBookmark(node As HtmlNode) As Boolean
        For Each selector In BookmarkSelectors
            Dim parts = Regex.Match(selector, "^(\w*)(?:\[([\w-]+)=""?([^""\]]*)""?\])?$")
            If parts.Success AndAlso (parts.Groups(1).Value = "" OrElse String.Equals(parts.Groups(1).Value, node.Name, StringComparison.OrdinalIgnoreCase)) AndAlso
               (parts.Groups(2).Value = "" OrElse node.GetAttributeValue(parts.Groups(2).Value, "") = parts.Groups(3).Value) Then Return True
        Next
        Return False
    End Function

End Class

Friend Class TextRun
    Public Page As Integer
    Public X, Y As Single
    Public Text As String
End Class
