' Holds the settable details of one component in a VBIDE project (name, caption, file name, owning
' project, kind and the component object) plus three read-only views computed from them. No setter
' checks its value, and nothing is filled in until a caller assigns it.
Imports hgvb6.HelpGenUtils

Namespace hgvb6
Friend Class SupportedProjectItem
    ''' <summary>
    ''' Undefined is 0, so a new instance reports Undefined until Kind is set.
    ''' </summary>
    Friend Enum ComponentKind
        Undefined = 0
        Form = 1
        UserControl = 2
        UserDocument = 3
    End Enum

    Private _name As String
    Private _caption As String
    Private _fileName As String
    Private _project As VBIDE.VBProject
    Private _kind As ComponentKind

    Private _component As VBIDE.VBComponent

    Friend ReadOnly Property ObjectTypeName As String
        Get
            ' TypeName gives the runtime type name of the component object, and "Nothing" while
            ' Component is unset.
            Return TypeName(_component)
        End Get
    End Property

    Friend Property Name As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            _name = value
        End Set
    End Property

    Friend ReadOnly Property Name4Xml As String
        Get
            ' Recomputed from the current Name on every read, so renaming also changes this
            ' result.
            Return ProcessSpecialChars.ReplaceSpecialChars(Me.Name)
        End Get
    End Property

    Friend ReadOnly Property NameNormalized As String
        Get
            ' Not cached: it is derived afresh from Name each time, like Name4Xml.
            Return NormalizeText(Me.Name)
        End Get
    End Property

    Friend Property Caption As String
        Get
            Return _caption
        End Get
        Set(ByVal value As String)
            _caption = value
        End Set
    End Property

    Friend Property Component As VBIDE.VBComponent
        Get
            Return _component
        End Get
        Set(ByVal value As VBIDE.VBComponent)
            _component = value
        End Set
    End Property

    Friend Property Kind As ComponentKind
        Get
            Return _kind
        End Get
        Set(ByVal value As ComponentKind)
            _kind = value
        End Set
    End Property

    Friend Property Project As VBIDE.VBProject
        Get
            Return _project
        End Get
        Set(ByVal value As VBIDE.VBProject)
            _project = value
        End Set
    End Property

    Friend Property FileName As String
        Get
            Return _fileName
        End Get
        Set(ByVal value As String)
            _fileName = value
        End Set
    End Property

End Class
End Namespace
