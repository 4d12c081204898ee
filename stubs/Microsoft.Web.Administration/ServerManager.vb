' Stand-in for IIS's configuration API (Microsoft.Web.Administration), which needs IIS on Windows.
' It holds what a fresh IIS has, the "Default Web Site" and the "DefaultAppPool", with only the
' members that the setup wizard calls. There is no IIS here, so CommitChanges writes nothing.
Public Class ServerManager

    Public ReadOnly Property ApplicationPools As New NamedCollection(Of ApplicationPool)(Function(item) item.Name)
    Public ReadOnly Property Sites As New NamedCollection(Of Site)(Function(item) item.Name)

    Public Sub New()
        ApplicationPools.Add(New ApplicationPool With {.Name = "DefaultAppPool"})
        Sites.Add(New Site With {.Name = "Default Web Site"})
    End Sub

    Public Sub CommitChanges()
    End Sub

End Class

Public Class ApplicationPool
    Public Property Name As String
    Public Property Enable32BitAppOnWin64 As Boolean
End Class

Public Class Site
    Public Property Name As String
    Public ReadOnly Property Applications As New ApplicationCollection
End Class

Public Class Application
    Public Property Path As String
    Public Property PhysicalPath As String
End Class

''' <summary>Pools or sites by index or by name, the name in any letter case.</summary>
Public Class NamedCollection(Of T)
    Inherits KeyedCollection(Of String, T)

    Private ReadOnly nameOfItem As Func(Of T, String)

    Public Sub New(ByVal nameOfItem As Func(Of T, String))
        MyBase.New(StringComparer.OrdinalIgnoreCase)
        Me.nameOfItem = nameOfItem
    End Sub

    Protected Overrides Function GetKeyForItem(ByVal item As T) As String
        Return nameOfItem(item)
    End Function

End Class

Public Class ApplicationCollection
    Inherits Collection(Of Application)

    Public Overloads Function Add(ByVal path As String, ByVal physicalPath As String) As Application
        Dim app As New Application With {.Path = path, .PhysicalPath = physicalPath}
        Add(app)
        Return app
    End Function

End Class
