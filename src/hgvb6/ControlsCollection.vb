' Wraps a Visual Basic Collection of arbitrary objects and makes it enumerable with For Each. The
' constructor calls Class_Initialize to create the inner collection, so Count, Add and enumeration
' work right after construction.
Option Explicit On
Option Strict On
Namespace hgvb6
Class ControlsCollection
    Implements System.Collections.IEnumerable
    ' local variable to hold the collection
    Private mcolControls As Collection

    ''' <summary>
    ''' Returns the inner collection field itself, so changes made through it show up in Count and
    ''' enumeration.
    ''' </summary>
    Public ReadOnly Property Items() As Collection
        Get
            Return mcolControls
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Return mcolControls.Count()
        End Get
    End Property

    ''' <summary>
    ''' Items are appended without a key, and the same object may be added more than once.
    ''' </summary>
    Public Sub Add(ByRef TheControl As Object)
        mcolControls.Add(TheControl)
    End Sub

    Private Sub Class_Initialize()
        mcolControls = New Collection
    End Sub

    Public Sub New()
        MyBase.New()
        Class_Initialize()
    End Sub

    Private Sub Class_Terminate()
        mcolControls = Nothing
    End Sub

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return mcolControls.GetEnumerator()
    End Function
End Class
End Namespace
