''' <summary>
''' The pages' DropDownList, mapped in web.config in place of ASP.NET's own. A list the code disables
''' (an edition's greyed properties) is disabled in the browser and its posted value is ignored, as
''' .NET does; Mono's list renders no disabled attribute and takes the posted value.
''' </summary>
Public Class DisabledAwareDropDownList
    Inherits DropDownList

    Protected Overrides Sub AddAttributesToRender(ByVal writer As HtmlTextWriter)
        If Not IsEnabled Then writer.AddAttribute(HtmlTextWriterAttribute.Disabled, "disabled")
        MyBase.AddAttributesToRender(writer)
    End Sub

    Protected Overrides Function LoadPostData(ByVal postDataKey As String, ByVal postCollection As Collections.Specialized.NameValueCollection) As Boolean
        If Not IsEnabled Then Return False
        Return MyBase.LoadPostData(postDataKey, postCollection)
    End Function

End Class
