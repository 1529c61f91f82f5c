' Found before System.Runtime.InteropServices.TypeIdentifierAttribute by the declarations in
' Namespace VBIDE, so that this compile-time copy of them is not marked TypeIdentifier.
Namespace VBIDE
Friend Class TypeIdentifierAttribute
    Inherits Attribute

    Public Sub New()
    End Sub

    Public Sub New(ByVal scope As String, ByVal identifier As String)
    End Sub
End Class
End Namespace
