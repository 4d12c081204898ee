' Stand-in for EvoPdf's HTML to image converter. It has no browser to take a picture of the page,
' so it saves a blank white image of the size of the converter's view in the given format.
Public Class ImgConverter

    ' There is no licence to check; the key is taken and ignored.
    Public Property LicenseKey As String

    Public Sub SaveImageFromUrlToFile(url As String, format As ImageFormat, path As String)
        Using image As New Bitmap(1024, 768), graphics = Drawing.Graphics.FromImage(image)
            graphics.Clear(Color.White)
            image.Save(path.Replace("\", "/"), format)
        End Using
    End Sub

End Class
