' Stand-in for Telerik.Web.Zip, handing the work on to SharpZipLib.
Namespace Global.Telerik.Web.Zip
    Public Class ZipPackage
        Private ReadOnly stream As Stream
        Private writer As ZipOutputStream
        Private reader As ZipFile
        Public ReadOnly Property ZipPackageEntries As New List(Of ZipPackageEntry)

        Private Sub New(s As Stream)
            stream = s
        End Sub

        ' A new package written to the stream; nothing is written until a file is added.
        Public Shared Function Create(s As Stream) As ZipPackage
            Return New ZipPackage(s)
        End Function

        Public Shared Function Open(s As Stream) As ZipPackage
            Dim package As New ZipPackage(s)
            If Not s.CanSeek Then
                Dim copy As New MemoryStream
                s.CopyTo(copy)
                s = copy
            End If
            package.reader = New ZipFile(s) With {.IsStreamOwner = False}
            For Each e As ZipEntry In package.reader
                If e.IsFile Then package.ZipPackageEntries.Add(New ZipPackageEntry(package.reader, e))
            Next
            Return package
        End Function

        Public Sub Add(fileName As String, fileNameInZip As String)
            If writer Is Nothing Then writer = New ZipOutputStream(stream) With {.IsStreamOwner = False}
            writer.PutNextEntry(New ZipEntry(ZipEntry.CleanName(fileNameInZip)) With {.DateTime = File.GetLastWriteTime(fileName)})
            Using f = File.OpenRead(fileName)
                f.CopyTo(writer)
            End Using
            writer.CloseEntry()
        End Sub

        Public Sub Close(closeStream As Boolean)
            writer?.Finish()
            writer?.Dispose()
            reader?.Close()
            If closeStream Then stream.Close()
        End Sub
    End Class

    Public Class ZipPackageEntry
        Private ReadOnly zip As ZipFile
        Private ReadOnly entry As ZipEntry
        Friend Sub New(z As ZipFile, e As ZipEntry)
            zip = z
            entry = e
        End Sub
        Public ReadOnly Property FileNameInZip As String
            Get
                Return entry.Name
            End Get
        End Property
        Public Function OpenInputStream() As Stream
            Return zip.GetInputStream(entry)
        End Function
    End Class
End Namespace
