''' <summary>
''' Holds pairs of strings in two small value classes with no shared state and no required call
''' order: the first keeps a project string and an icon string, both changeable through properties,
''' and the second keeps two strings given to its constructor.
''' </summary>
Public Class ProjectRow_Basic
    Private _Projects As String
    Private _ProjectIcon As String

    Public Sub New(ByVal projects As String, ByVal projecticon As String)
        _ProjectIcon = projecticon
        _Projects = projects
    End Sub

    Public Property projects() As String
        Get
            Return _Projects
        End Get
        Set(ByVal value As String)
            _Projects = value
        End Set
    End Property

    Public Property projecticon() As String
        Get
            Return _ProjectIcon
        End Get
        Set(ByVal value As String)
            _ProjectIcon = value
        End Set
    End Property

End Class

Public Class ProjectRow_Details
    Private _a As String
    Private _b As String

    Public Sub New(ByVal a As String, ByVal b As String)
        _a = a
        _b = b
    End Sub

    ''' <summary>
    ''' A is the only value of this class that can be replaced after construction.
    ''' </summary>
    Public Property A() As String

        Get
            Return _a
        End Get
        Set(ByVal value As String)
            _a = value
        End Set
    End Property

    ''' <summary>
    ''' B has no setter, so it keeps whatever the constructor received for as long as the object
    ''' lives.
    ''' </summary>
    Public ReadOnly Property B() As String
        Get
            Return _b
        End Get
    End Property

End Class
