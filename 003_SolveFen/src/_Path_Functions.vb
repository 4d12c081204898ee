Module _Path_Functions
    ''' <summary>
    ''' Returns the folder of the request's physical path, including the trailing backslash
    ''' </summary>
    Public Function ProjPath(ByVal request As System.Web.HttpRequest) As String
        Return request.PhysicalPath.Replace("/", "\").Substring(0, request.PhysicalPath.Replace("/", "\").LastIndexOf("\") + 1)
    End Function
    Public Function ProjName(ByVal sProjectPath As String) As String
        ' Drops the trailing backslash that ProjPath keeps.
        Dim sCurrentPath = Left(sProjectPath, Len(sProjectPath) - 1)
        ' Mid is 1-based, so +2 skips the backslash: "C:\Help\Doc" gives "Doc".
        sCurrentPath = Mid(sCurrentPath, sCurrentPath.LastIndexOf("\") + 2)
        If UCase(sCurrentPath) = "_ENGINE" Then sCurrentPath = ""
        Return sCurrentPath
    End Function
End Module
