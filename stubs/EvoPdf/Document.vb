' Stand-in for EvoPdf's PDF document and the elements added to its pages. The PDF is written with
' PdfPig's document builder in its standard Helvetica; coordinates are points from a page's top-left corner.
Public Class Document
    Friend Const Margin As Single = 36, FontSize As Single = 10
    Friend ReadOnly Builder As New PdfDocumentBuilder()
    Friend ReadOnly Font As PdfDocumentBuilder.AddedFont
    ' Page size, and the bands kept for header and footer above and below the content
    Friend ReadOnly Width, Height, Top, Bottom As Single
    Private ReadOnly fontHas As New Dictionary(Of Char, Boolean)

    Public ReadOnly Property Pages As New List(Of PdfPage)
    Public ReadOnly Property Fonts As New PdfFontCollection
    Public ReadOnly Property Templates As New TemplateCollection
    ' Taken and ignored: PdfPig's builder writes no open action.
    Public ReadOnly Property OpenAction As New DocumentOpenAction

    Friend Sub New(size As PdfPageSize, orientation As PdfPageOrientation, top As Single, bottom As Single)
        Font = Builder.AddStandard14Font(Standard14Font.Helvetica)
        Width = If(orientation = PdfPageOrientation.Landscape, size.Height, size.Width)
        Height = If(orientation = PdfPageOrientation.Landscape, size.Width, size.Height)
        Me.Top = top
        Me.Bottom = bottom
        AddPage()
    End Sub

    Friend Sub AddPage()
        Pages.Add(New PdfPage(Me, Builder.AddPage(Width, Height)))
    End Sub

    Friend Function Measure(text As String, size As Single) As Single
        Dim letters = Pages(0).Builder.MeasureText(text, size, New PdfPoint(0, 0), Font)
        Return If(letters.Count = 0, 0, CSng(letters(letters.Count - 1).EndBaseLine.X))
    End Function

    ' The text with a space for each non-breaking space, accents dropped, and "?" for each character
    ' the font lacks. PdfPig writes characters 128-255 with the codes of the font's own encoding, which
    ' shows other glyphs there, so those are lacking too.
    Friend Function Printable(text As String) As String
        Dim result As New StringBuilder
        For Each c In text.Replace(ChrW(160), " "c).Normalize(NormalizationForm.FormD)
            If Char.GetUnicodeCategory(c) = Globalization.UnicodeCategory.NonSpacingMark Then Continue For
            If Not fontHas.ContainsKey(c) Then
                Try
                    Measure(c, FontSize)
                    fontHas(c) = AscW(c) < 128 OrElse AscW(c) > 255
                Catch ex As InvalidOperationException
                    fontHas(c) = False
                End Try
            End If
            result.Append(If(fontHas(c), c, "?"c))
        Next
        Return result.ToString()
    End Function

    Public Sub Save(path As String)
        For Each page In Pages
            If page.Header IsNot Nothing Then page.Header.Draw(page, 0)
            If page.Footer IsNot Nothing Then page.Footer.Draw(page, Height - page.Footer.Height)
        Next
        File.WriteAllBytes(path, Builder.Build())
    End Sub

    Public Sub Close()
        Builder.Dispose()
    End Sub

End Class

Public Class PdfPage
    Friend ReadOnly Document As Document
    Friend ReadOnly Builder As PdfPageBuilder
    Public Property Header As Template
    Public Property Footer As Template

    Friend Sub New(document As Document, builder As PdfPageBuilder)
        Me.Document = document
        Me.Builder = builder
    End Sub

    ' The element's coordinates are taken from the top-left of the content area, below the header band.
    Public Sub AddElement(element As TextElement)
        Dim text = Document.Printable(element.Text)
        Dim x = element.X
        If element.TextAlign = HorizontalTextAlign.Right Then x += element.Width - Document.Measure(text, element.Font.Size)
        Builder.SetTextAndFillColor(element.ForeColor.R, element.ForeColor.G, element.ForeColor.B)
        DrawText(text, x, Document.Top + element.Y, element.Font.Size)
        Builder.ResetColor()
    End Sub

    ' Draws a line of text whose top-left corner is at x, top
    Friend Sub DrawText(text As String, x As Single, top As Single, size As Single)
        Builder.AddText(text, size, New PdfPoint(x, Document.Height - top - size * 0.8), Document.Font)
    End Sub
End Class

Public Class Template
    Friend ReadOnly Width, Height As Single
    Private ReadOnly elements As New List(Of HtmlToPdfElement)

    Friend Sub New(width As Single, height As Single)
        Me.Width = width
        Me.Height = height
    End Sub

    Public Sub AddElement(element As HtmlToPdfElement)
        elements.Add(element)
    End Sub

    ' Lays each element's text out inside the template at the given distance from the page's top; what overflows is cut.
    Friend Sub Draw(page As PdfPage, top As Single)
        For Each element In elements
            Dim html As New HtmlDocument
            html.LoadHtml(element.Html)
            Dim layout As New TextLayout(page.Document, Document.Margin, Width - Document.Margin, Height - Document.Margin / 2)
            layout.Add(html.DocumentNode)
            For Each run In layout.Runs.Where(Function(r) r.Page = 0)
                page.DrawText(run.Text, run.X, top + Document.Margin / 2 + run.Y, Document.FontSize)
            Next
        Next
    End Sub
End Class

Public Class TemplateCollection
    Public Function AddNewTemplate(width As Single, height As Single) As Template
        Return New Template(width, height)
    End Function
End Class

' Text shown as its HTML's text; the base URL would resolve images, which are not drawn.
Public Class HtmlToPdfElement
    Friend ReadOnly Html As String

    Public Sub New(html As String, baseUrl As String)
        Me.Html = html
    End Sub
End Class

' One line of text in a box, placed at the box's left or right and at its top
Public Class TextElement
    Friend ReadOnly X, Y, Width As Single
    Friend ReadOnly Text As String
    Friend ReadOnly Font As PdfFont
    Public Property TextAlign As HorizontalTextAlign
    Public Property VerticalTextAlign As VerticalTextAlign
    Public Property ForeColor As Color = Color.Black

    Public Sub New(x As Single, y As Single, width As Single, height As Single, text As String, font As PdfFont)
        Me.X = x
        Me.Y = y
        Me.Width = width
        Me.Text = text
        Me.Font = font
    End Sub
End Class

' A font is drawn as Helvetica of its size.
Public Class PdfFont
    Friend Size As Single
End Class

Public Class PdfFontCollection
    Public Function Add(font As Font, embed As Boolean) As PdfFont
        Return New PdfFont With {.Size = font.SizeInPoints}
    End Function
End Class

Public Class DocumentOpenAction
    Public Property Action As PdfActionJavaScript
End Class

Public Class PdfActionJavaScript
    Public Sub New(javaScript As String)
    End Sub
End Class

Public Enum HorizontalTextAlign
    Left
    Right
End Enum

Public Enum VerticalTextAlign
    Top
End Enum
