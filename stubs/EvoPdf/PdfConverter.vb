' Stand-in for EvoPdf's HTML to PDF converter, which renders pages in a browser engine of its own.
' This one fetches the page, lays its text out (TextLayout) and notes where mapped elements and bookmarks fall.
Public Class PdfConverter

    ' There is no licence to check; the key is taken and ignored.
    Public Property LicenseKey As String
    Public Property NavigationTimeout As Integer = 60
    Public Property HtmlViewerWidth As Integer = 1024
    Public ReadOnly Property PdfDocumentOptions As New PdfDocumentOptions
    Public ReadOnly Property PdfHeaderOptions As New PdfHeaderOptions
    Public ReadOnly Property PdfFooterOptions As New PdfFooterOptions
    Public ReadOnly Property PdfBookmarkOptions As New PdfBookmarkOptions
    Public ReadOnly Property HtmlElementsMappingOptions As New HtmlElementsMappingOptions

    Public Function GetPdfDocumentObjectFromUrl(url As String) As Document
        Dim request = WebRequest.Create(url)
        request.Timeout = NavigationTimeout * 1000
        Dim html As New HtmlDocument
        Using response = request.GetResponse()
            html.Load(response.GetResponseStream(), Encoding.UTF8)
        End Using

        Dim options = PdfDocumentOptions
        Dim pdfDocument As New Document(options.PdfPageSize, options.PdfPageOrientation,
                                     If(options.ShowHeader, PdfHeaderOptions.HeaderHeight, 0), If(options.ShowFooter, PdfFooterOptions.FooterHeight, 0))
        ' The right edge leaves room for the page numbers that callers add beside mapped elements.
        Dim layout As New TextLayout(pdfDocument, Document.Margin, pdfDocument.Width - 3 * Document.Margin, pdfDocument.Height - pdfDocument.Top - pdfDocument.Bottom)
        layout.MappedIds = New HashSet(Of String)(HtmlElementsMappingOptions.HtmlElementSelectors.Where(Function(s) s.StartsWith("#")).Select(Function(s) s.Substring(1)))
        layout.BookmarkSelectors = PdfBookmarkOptions.HtmlElementSelectors
        layout.Add(html.DocumentNode)

        For i = 1 To layout.PageCount - 1
            pdfDocument.AddPage()
        Next
        For Each run In layout.Runs
            pdfDocument.Pages(run.Page).DrawText(run.Text, run.X, pdfDocument.Top + run.Y, Document.FontSize)
        Next
        HtmlElementsMappingOptions.HtmlElementsMappingResult = New HtmlElementsMappingResult With {.Elements = layout.Mappings}
        pdfDocument.Builder.Bookmarks = New Bookmarks(layout.Bookmarks.Select(Function(mark) CType(New DocumentBookmarkNode(mark.Text, 0,
            New ExplicitDestination(mark.Page + 1, ExplicitDestinationType.XyzCoordinates, New ExplicitDestinationCoordinates(0, pdfDocument.Height - pdfDocument.Top - mark.Y)),
            New BookmarkNode() {}), BookmarkNode)).ToList())
        Return pdfDocument
    End Function

End Class

Public Class PdfDocumentOptions
    Public Property PdfPageSize As PdfPageSize = PdfPageSize.Letter
    ' Taken and ignored: PdfPig compresses as it does, and no images are drawn.
    Public Property PdfCompressionLevel As PdfCompressionLevel
    Public Property AvoidImageBreak As Boolean
    Public Property PdfPageOrientation As PdfPageOrientation
    Public Property ShowHeader As Boolean
    Public Property ShowFooter As Boolean
End Class

Public Class PdfHeaderOptions
    Public Property HeaderHeight As Single = 50
End Class

Public Class PdfFooterOptions
    Public Property FooterHeight As Single = 50
End Class

Public Class PdfBookmarkOptions
    ' Selectors of the form TAG, TAG[attribute="value"] or [attribute="value"]
    Public Property HtmlElementSelectors As String() = {}
End Class

Public Class HtmlElementsMappingOptions
    ' Selectors of the form #id
    Public Property HtmlElementSelectors As String() = {}
    Public Property HtmlElementsMappingResult As HtmlElementsMappingResult
End Class

Public Class HtmlElementsMappingResult
    Friend Elements As Dictionary(Of String, HtmlElementMapping)

    Public Function GetElementByHtmlId(id As String) As HtmlElementMapping
        Dim mapping As HtmlElementMapping = Nothing
        Elements.TryGetValue(id, mapping)
        Return mapping
    End Function
End Class

Public Class HtmlElementMapping
    Public ReadOnly Property PdfRectangles As New List(Of HtmlElementPdfRectangle)
End Class

' Where an element starts: its page (from 0) and its first line, in points from the top-left of the page's content area.
Public Class HtmlElementPdfRectangle
    Public Property PageIndex As Integer
    Public Property Rectangle As RectangleF
End Class

Public Class PdfPageSize
    Public Shared ReadOnly Letter As New PdfPageSize With {.Width = 612, .Height = 792}
    Friend Width, Height As Single
End Class

Public Enum PdfCompressionLevel
    Normal
End Enum

Public Enum PdfPageOrientation
    Portrait
    Landscape
End Enum
