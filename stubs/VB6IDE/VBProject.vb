' Part of the stand-in for the Visual Basic 6 IDE (no VB6 here): a project read from its .vbp file,
' its components read from their .frm/.ctl/.dob files, the IDE's windows and its collections.
Imports System.Text

Public Class VBProject
    Implements VBIDE.VBProject
    Friend ReadOnly VBE As VBE
    Friend ReadOnly FileEvents As New FileControlEvents
    Friend ReadOnly Components As New List(Of VBComponent)
    Private _helpFile As String = ""
    Private _dirty As Boolean
    Public ReadOnly Property Name As String Implements VBIDE.VBProject.Name
    ''' <summary>The .vbp file; Nothing for a project never saved.</summary>
    Public Property FileName As String Implements VBIDE.VBProject.FileName
    Public ReadOnly Property VBComponents As VBIDE.VBComponents = New VBCollection(Components) Implements VBIDE.VBProject.VBComponents

    ''' <summary>
    ''' Reads the .vbp file; a new project has no file (fileName Nothing) and is named name.
    ''' </summary>
    Friend Sub New(ByVal vbe As VBE, ByVal fileName As String, ByVal name As String)
        Me.VBE = vbe
        Me.FileName = fileName
        Me.Name = name
        If fileName Is Nothing Then Return
        For Each line In File.ReadAllLines(fileName, Encoding.Default).Where(Function(l) l.Contains("="))
            Dim key = line.Substring(0, line.IndexOf("="c)), value = line.Substring(line.IndexOf("="c) + 1)
            Select Case key
                Case "Name" : Me.Name = FrmBlock.ParseValue(value)
                Case "HelpFile" : _helpFile = FrmBlock.ParseValue(value)
                Case "Form", "UserControl", "UserDocument", "PropertyPage", "Designer", "Module", "Class"
                    ' "Form=Forms\frmAbout.frm" or "Module=Module1; Module1.bas", relative to the .vbp.
                    Dim file = value.Substring(value.IndexOf(";"c) + 1).Trim().Replace("\"c, Path.DirectorySeparatorChar)
                    Components.Add(New VBComponent(Me, key, Path.GetFullPath(Path.Combine(Path.GetDirectoryName(fileName), file))))
            End Select
        Next
    End Sub

    ''' <summary>The project or one of its components changed since the last save.</summary>
    Public Property IsDirty As Boolean Implements VBIDE.VBProject.IsDirty
        Get
            Return _dirty OrElse Components.Any(Function(c) c.IsDirty)
        End Get
        Set(ByVal value As Boolean)
            _dirty = value
        End Set
    End Property

    Public ReadOnly Property Saved As Boolean Implements VBIDE.VBProject.Saved
        Get
            Return FileName IsNot Nothing AndAlso Not IsDirty
        End Get
    End Property

    Public Property HelpFile As String Implements VBIDE.VBProject.HelpFile
        Get
            Return _helpFile
        End Get
        Set(ByVal value As String)
            _helpFile = value
            _dirty = True
        End Set
    End Property

    ''' <summary>Writes the .vbp with its HelpFile="…" line (before Title= when it had none).</summary>
    Public Sub SaveAs(ByVal fileName As String) Implements VBIDE.VBProject.SaveAs
        Dim lines = If(Me.FileName Is Nothing, New List(Of String) From {"Type=Exe", "Name=""" & Name & """"}, File.ReadAllLines(Me.FileName, Encoding.Default).ToList())
        Dim text = "HelpFile=""" & _helpFile & """"
        Dim i = lines.FindIndex(Function(l) l.StartsWith("HelpFile="))
        If i >= 0 Then
            lines(i) = text
        Else
            i = lines.FindIndex(Function(l) l.StartsWith("Title=") OrElse l.StartsWith("["))
            lines.Insert(If(i < 0, lines.Count, i), text)
        End If
        File.WriteAllBytes(fileName, Encoding.Default.GetBytes(String.Join(vbCrLf, lines) & vbCrLf))
        Me.FileName = fileName
        _dirty = False
    End Sub
End Class

Public Class VBComponent
    Implements VBIDE.VBComponent
    Friend ReadOnly Project As VBProject
    Friend ReadOnly Kind As String
    Friend Root As FrmBlock
    Private _fileName As String
    ''' <summary>The designer window once it was opened.</summary>
    Friend OpenWindow As Window
    ''' <summary>The Attribute VB_Name of the file.</summary>
    Public Property Name As String
    Public Property IsDirty As Boolean Implements VBIDE.VBComponent.IsDirty
    ''' <summary>The VBForm of a form, user control or user document; Nothing for a module.</summary>
    Public Property Designer As Object Implements VBIDE.VBComponent.Designer
    Public ReadOnly Property VBE As VBIDE.VBE Implements VBIDE.VBComponent.VBE

    Friend Sub New(ByVal project As VBProject, ByVal kind As String, ByVal fileName As String)
        Me.Project = project
        Me.Kind = kind
        VBE = project.VBE
        _fileName = fileName
        Reload()
    End Sub

    Public ReadOnly Property Properties As VBIDE.Properties Implements VBIDE.VBComponent.Properties
        Get
            Return If(Root Is Nothing, Nothing, New Properties(Root, Me))
        End Get
    End Property

    ''' <summary>The source file and, when there is one, its binary file (.frx, .ctx, .dox).</summary>
    Private ReadOnly Property Files As List(Of String)
        Get
            Dim binary = Path.ChangeExtension(_fileName, Path.GetExtension(_fileName).Substring(0, 3) & "x")
            Return {_fileName, binary}.Where(Function(f) f = _fileName OrElse File.Exists(f)).ToList()
        End Get
    End Property

    Public ReadOnly Property FileCount As Short Implements VBIDE.VBComponent.FileCount
        Get
            Return CShort(Files.Count)
        End Get
    End Property

    ''' <summary>The component's files, from 1.</summary>
    Default Public ReadOnly Property FileNames(ByVal index As Short) As String Implements VBIDE.VBComponent.FileNames
        Get
            Return Files(index - 1)
        End Get
    End Property

    ''' <summary>Writes the file with the properties changed since it was read.</summary>
    Public Sub SaveAs(ByVal fileName As String) Implements VBIDE.VBComponent.SaveAs
        Dim lines = File.ReadAllLines(_fileName, Encoding.Default).ToList()
        Root.Save(lines)
        File.WriteAllBytes(fileName, Encoding.Default.GetBytes(String.Join(vbCrLf, lines) & vbCrLf))
        Root.Saved(FrmBlock.Parse(lines, ""))
        _fileName = fileName
        IsDirty = False
    End Sub

    ''' <summary>Reads the file again, dropping the changes, and redraws an open designer.</summary>
    Public Sub Reload() Implements VBIDE.VBComponent.Reload
        Name = Path.GetFileNameWithoutExtension(_fileName)
        Root = FrmBlock.Parse(File.ReadAllLines(_fileName, Encoding.Default), Name)
        Designer = If(Root Is Nothing, Nothing, New VBForm(Me))
        IsDirty = False
        If OpenWindow IsNot Nothing Then ShowSurface()
    End Sub

    ''' <summary>
    ''' The designer window, made on first use and kept: its caption is like
    ''' "Project1 - frmMain (Form)" and its first child window is the form surface.
    ''' </summary>
    Public Function DesignerWindow() As VBIDE.Window Implements VBIDE.VBComponent.DesignerWindow
        If OpenWindow Is Nothing Then
            OpenWindow = New Window(New Panel With {.Text = Project.Name & " - " & Name & " (" & Kind & ")", .AutoScroll = True, .Visible = False})
            ShowSurface()
            OpenWindow.Control.Size = OpenWindow.Control.Controls(0).Size + New Size(20, 20)
            Project.VBE.Desk.Controls.Add(OpenWindow.Control)
            Project.VBE.DesignerWindows.Add(OpenWindow)
        End If
        Return OpenWindow
    End Function

    Private Sub ShowSurface()
        If OpenWindow.Control.Controls.Count > 0 Then OpenWindow.Control.Controls(0).Dispose()
        Dim surface = CType(Designer, VBForm).BuildSurface()
        OpenWindow.Control.Controls.Add(surface)
        surface.Show()
    End Sub

    ''' <summary>Shows the designer window in front of the others.</summary>
    Public Sub Activate() Implements VBIDE.VBComponent.Activate
        DesignerWindow().SetFocus()
    End Sub

    ''' <summary>The line of the project explorer.</summary>
    Public Overrides Function ToString() As String
        Return "    " & Name & " (" & Path.GetFileName(_fileName) & ")"
    End Function
End Class

''' <summary>A window of the IDE: the main window or a designer window inside it.</summary>
Public Class Window
    Implements VBIDE.Window
    Friend ReadOnly Control As Control
    Private _state As VBIDE.vbext_WindowState

    Friend Sub New(ByVal control As Control)
        Me.Control = control
    End Sub

    Public ReadOnly Property Caption As String Implements VBIDE.Window.Caption
        Get
            Return Control.Text
        End Get
    End Property

    Public Property Visible As Boolean Implements VBIDE.Window.Visible
        Get
            Return Control.Visible
        End Get
        Set(ByVal value As Boolean)
            Control.Visible = value
        End Set
    End Property

    ''' <summary>Maximized, a designer window fills the main window.</summary>
    Public Property WindowState As VBIDE.vbext_WindowState Implements VBIDE.Window.WindowState
        Get
            Return _state
        End Get
        Set(ByVal value As VBIDE.vbext_WindowState)
            _state = value
            Control.Dock = If(value = VBIDE.vbext_WindowState.vbext_ws_Maximize, DockStyle.Fill, DockStyle.None)
        End Set
    End Property

    Public Sub SetFocus() Implements VBIDE.Window.SetFocus
        Control.Show()
        Control.BringToFront()
        Control.Focus()
    End Sub

    Public Sub Close() Implements VBIDE.Window.Close
        Control.Hide()
    End Sub

    Public ReadOnly Property HWnd As Integer Implements VBIDE.Window.HWnd
        Get
            Return Control.Handle.ToInt32()
        End Get
    End Property
End Class

''' <summary>The IDE's collections (of projects, components, controls, windows): Count, Item, For Each.</summary>
Public Class VBCollection
    Implements VBIDE.VBProjects, VBIDE.VBComponents, VBIDE.VBControls, VBIDE.Windows, IEnumerable
    Private ReadOnly _list As IList

    Friend Sub New(ByVal list As IList)
        _list = list
    End Sub

    Public ReadOnly Property Count As Integer Implements VBIDE.VBProjects.Count, VBIDE.VBControls.Count
        Get
            Return _list.Count
        End Get
    End Property

    ''' <summary>The first project, Nothing when none is open.</summary>
    Public ReadOnly Property StartProject As VBIDE.VBProject Implements VBIDE.VBProjects.StartProject
        Get
            Return If(_list.Count > 0, _list(0), Nothing)
        End Get
    End Property

    ''' <summary>The component of that name (any case) or number (from 1).</summary>
    Public Function Item(ByVal index As Object) As VBIDE.VBComponent Implements VBIDE.VBComponents.Item
        If TypeOf index Is String Then Return _list.Cast(Of VBComponent)().First(Function(c) String.Equals(c.Name, CStr(index), StringComparison.OrdinalIgnoreCase))
        Return _list(CInt(index) - 1)
    End Function

    Public Function GetEnumerator() As IEnumerator Implements VBIDE.VBProjects.GetEnumerator, VBIDE.VBComponents.GetEnumerator, VBIDE.VBControls.GetEnumerator, VBIDE.Windows.GetEnumerator, IEnumerable.GetEnumerator
        Return _list.GetEnumerator()
    End Function
End Class
