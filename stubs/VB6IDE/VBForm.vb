' Part of the stand-in for the Visual Basic 6 IDE (no VB6 here): the designer of a form, user control
' or user document, its controls with their properties, the live controls (ControlObject) and the
' form surface drawn with WinForms controls.

''' <summary>
''' The designer of a component (VBComponent.Designer); TypeName gives "VBForm" as in VB6.
''' </summary>
Public Class VBForm
    Implements VBIDE.VBForm
    Friend ReadOnly All As New List(Of VBControl)
    Friend ReadOnly Top As New List(Of VBControl)
    Public ReadOnly Property Parent As VBComponent
    ''' <summary>All controls of the form, nested ones too, in the order of the file.</summary>
    Public ReadOnly Property VBControls As VBIDE.VBControls = New VBCollection(All) Implements VBIDE.VBForm.VBControls
    Public ReadOnly Property ContainedVBControls As VBIDE.VBControls = New VBCollection(Top)

    Friend Sub New(ByVal component As VBComponent)
        Parent = component
        For Each b In component.Root.Blocks
            Top.Add(New VBControl(b, Me, Nothing))
        Next
    End Sub

    ''' <summary>
    ''' The form surface: a window with the form's caption, border and top-level menus, whose
    ''' client area is ClientWidth x ClientHeight, holding the controls drawn at their places.
    ''' </summary>
    Friend Function BuildSurface() As Form
        Dim root = Parent.Root
        Dim surface As New Form With {.TopLevel = False, .Location = New Point(10, 10), .FormBorderStyle = FormBorderStyle.None, .Text = root.Name}
        If root.ClassName = "Form" Then
            surface.Text = CStr(root.Prop("Caption"))
            surface.FormBorderStyle = {FormBorderStyle.None, FormBorderStyle.FixedSingle, FormBorderStyle.Sizable, FormBorderStyle.FixedDialog, FormBorderStyle.FixedToolWindow, FormBorderStyle.SizableToolWindow}(CInt(root.Prop("BorderStyle")))
        End If
        surface.ClientSize = New Size(root.Num("ClientWidth") \ FrmBlock.Twips, root.Num("ClientHeight") \ FrmBlock.Twips)
        For Each c In Top
            c.DrawOn(surface)
        Next
        Dim menus = Top.Where(Function(c) c.ClassName = "Menu").ToList()
        If menus.Count > 0 Then
            ' The menu bar between the title bar and the controls; User32 answers it as outside
            ' the client area, as Windows does.
            Dim bar As New MenuStrip With {.AutoSize = False, .Height = SystemInformation.MenuHeight, .Dock = DockStyle.Top}
            For Each m In menus
                bar.Items.Add(CStr(m.Block.Prop("Caption")))
            Next
            For Each c As Control In surface.Controls
                c.Top += bar.Height
            Next
            surface.ClientSize += New Size(0, bar.Height)
            surface.Controls.Add(bar)
            surface.MainMenuStrip = bar
        End If
        Return surface
    End Function
End Class

Public Class VBControl
    Implements VBIDE.VBControl
    Friend ReadOnly Block As FrmBlock
    Friend ReadOnly Children As New List(Of VBControl)
    Friend Drawn As Control
    ''' <summary>The class of the .frm's Begin line without its library: "TextBox", "SSTab", …</summary>
    Public ReadOnly Property ClassName As String
    Public ReadOnly Property Properties As VBIDE.Properties Implements VBIDE.VBControl.Properties
    Public ReadOnly Property ControlObject As Object Implements VBIDE.VBControl.ControlObject
    ''' <summary>The VBForm, or the control this one sits in.</summary>
    Public ReadOnly Property Container As Object Implements VBIDE.VBControl.Container
    Public ReadOnly Property ContainedVBControls As VBIDE.VBControls = New VBCollection(Children) Implements VBIDE.VBControl.ContainedVBControls

    Friend Sub New(ByVal block As FrmBlock, ByVal form As VBForm, ByVal container As VBControl)
        Me.Block = block
        ClassName = block.ClassName
        Properties = New Properties(block, form.Parent)
        Me.Container = If(container, CObj(form))
        Select Case ClassName
            Case "SSTab" : ControlObject = New TabDlg.SSTab(Me)
            Case "Toolbar" : ControlObject = New MSComctlLib.Toolbar(Me)
            Case "StatusBar" : ControlObject = New MSComctlLib.StatusBar(Me)
            Case Else : ControlObject = New ControlObject(Me)
        End Select
        form.All.Add(Me)
        For Each b In block.Blocks
            Children.Add(New VBControl(b, form, Me))
        Next
    End Sub

    ''' <summary>The name as an SSTab lists it: "Option1(0)" for a member of a control array.</summary>
    Friend ReadOnly Property FullName As String
        Get
            Return Block.Name & If(Block.Props.ContainsKey("Index"), "(" & Block.Num("Index") & ")", "")
        End Get
    End Property

    ''' <summary>Moves the control and its drawing to another Left (twips).</summary>
    Friend Sub MoveTo(ByVal left As Integer)
        Block.Props("Left") = left
        If Drawn IsNot Nothing Then Drawn.Left = CInt(left / FrmBlock.Twips)
    End Sub

    ''' <summary>
    ''' Draws the control on its container as a plain WinForms control at Left, Top, Width, Height
    ''' (15 twips a pixel); a menu is not drawn, a control of another type is a box with its name.
    ''' </summary>
    Friend Sub DrawOn(ByVal parent As Control)
        Dim c As Control
        Select Case ClassName
            Case "Menu" : Return
            Case "TextBox" : c = New TextBox With {.Multiline = True}
            Case "Label" : c = New Label
            Case "CommandButton" : c = New Button
            Case "Frame" : c = New GroupBox
            Case "CheckBox" : c = New CheckBox With {.Checked = Block.Num("Value") = 1}
            Case "OptionButton" : c = New RadioButton With {.Checked = Block.Num("Value") <> 0}
            Case "ComboBox" : c = New ComboBox
            Case "ListBox" : c = New ListBox With {.IntegralHeight = False}
            Case "PictureBox" : c = New Panel With {.BorderStyle = BorderStyle.Fixed3D}
            Case "SSTab", "Toolbar", "StatusBar" : c = New Panel
            Case Else : c = New Label With {.BorderStyle = BorderStyle.FixedSingle, .Text = Block.Name}
        End Select
        If c.Text = "" Then c.Text = CStr(Block.PropOr("Caption", Block.PropOr("Text", "")))
        c.Bounds = New Rectangle(CInt(Block.Num("Left") / FrmBlock.Twips), CInt(Block.Num("Top") / FrmBlock.Twips), Block.Num("Width") \ FrmBlock.Twips, Block.Num("Height") \ FrmBlock.Twips)
        Drawn = c
        parent.Controls.Add(c)
        If ClassName = "SSTab" Then AddHandler c.Paint, AddressOf PaintTabs
        Dim x = 0
        If ClassName = "Toolbar" Then
            Dim bar As MSComctlLib.Toolbar = ControlObject
            Dim w = CInt(bar.ButtonWidth) \ FrmBlock.Twips
            For Each b In bar.Buttons
                c.Controls.Add(New Button With {.Text = b.Caption, .Bounds = New Rectangle(x, 0, w, CInt(bar.ButtonHeight) \ FrmBlock.Twips)})
                x += w
            Next
        ElseIf ClassName = "StatusBar" Then
            For Each p In CType(ControlObject, MSComctlLib.StatusBar).Panels
                c.Controls.Add(New Label With {.Text = p.Text, .BorderStyle = BorderStyle.Fixed3D, .Bounds = New Rectangle(x, 2, p.Width \ FrmBlock.Twips, c.Height - 4)})
                x += p.Width \ FrmBlock.Twips + 2
            Next
        End If
        For Each child In Children
            child.DrawOn(c)
        Next
    End Sub

    ''' <summary>The tabs of an SSTab in rows of TabsPerRow, the current one lighter, over the page.</summary>
    Private Sub PaintTabs(ByVal sender As Object, ByVal e As PaintEventArgs)
        Dim tabs As TabDlg.SSTab = ControlObject
        Dim perRow = tabs.TabsPerRow, h = CInt(tabs.TabHeight) \ FrmBlock.Twips, w = Drawn.Width \ perRow
        Dim rows = (tabs.Tabs - 1) \ perRow + 1
        e.Graphics.DrawRectangle(SystemPens.ControlDark, 0, rows * h, Drawn.Width - 1, Drawn.Height - rows * h - 1)
        For t = 0 To tabs.Tabs - 1
            Dim r As New Rectangle((t Mod perRow) * w, ((tabs.Tabs - 1) \ perRow - t \ perRow) * h, w - 1, h)
            If t = tabs.Tab Then e.Graphics.FillRectangle(SystemBrushes.ControlLightLight, r)
            e.Graphics.DrawRectangle(SystemPens.ControlDark, r)
            TextRenderer.DrawText(e.Graphics, CStr(Block.Prop("TabCaption(" & t & ")")), Drawn.Font, r, Drawn.ForeColor)
        Next
    End Sub
End Class

''' <summary>
''' The properties of a form or control by name (any case): Properties("Left") or
''' Properties.Item("Left"); a name the object does not have raises.
''' </summary>
Public Class Properties
    Implements VBIDE.Properties
    Private ReadOnly _block As FrmBlock
    Private ReadOnly _component As VBComponent

    Friend Sub New(ByVal block As FrmBlock, ByVal component As VBComponent)
        _block = block
        _component = component
    End Sub

    Default Public ReadOnly Property Item(ByVal index As Object) As VBIDE.Property
        Get
            _block.Prop(CStr(index))
            Return New [Property](_block, CStr(index), _component)
        End Get
    End Property

    Private Function ItemOf(ByVal index As Object) As VBIDE.Property Implements VBIDE.Properties.Item
        Return Item(index)
    End Function
End Class

Public Class [Property]
    Implements VBIDE.Property
    Private ReadOnly _block As FrmBlock
    Private ReadOnly _name As String
    Private ReadOnly _component As VBComponent

    Friend Sub New(ByVal block As FrmBlock, ByVal name As String, ByVal component As VBComponent)
        _block = block
        _name = name
        _component = component
    End Sub

    ''' <summary>Setting a value marks the component as changed, to be written by its SaveAs.</summary>
    Public Property Value As Object Implements VBIDE.Property.Value
        Get
            Return _block.Prop(_name)
        End Get
        Set(ByVal value As Object)
            _block.SetProp(_name, value)
            _component.IsDirty = True
        End Set
    End Property
End Class

''' <summary>
''' The live control of a VBControl (VBControl.ControlObject), read late-bound by the add-in.
''' </summary>
Public Class ControlObject
    Friend ReadOnly Owner As VBControl

    Friend Sub New(ByVal owner As VBControl)
        Me.Owner = owner
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return Owner.Block.Name
        End Get
    End Property

    Public ReadOnly Property Caption As Object
        Get
            Return Owner.Block.Prop("Caption")
        End Get
    End Property

    Public ReadOnly Property Left As Object
        Get
            Return Owner.Block.Prop("Left")
        End Get
    End Property

    Public ReadOnly Property Top As Object
        Get
            Return Owner.Block.Prop("Top")
        End Get
    End Property

    Public ReadOnly Property Width As Object
        Get
            Return Owner.Block.Prop("Width")
        End Get
    End Property

    Public ReadOnly Property Height As Object
        Get
            Return Owner.Block.Prop("Height")
        End Get
    End Property

    Public ReadOnly Property ToolTipText As Object
        Get
            Return Owner.Block.Prop("ToolTipText")
        End Get
    End Property
End Class

Namespace TabDlg
    ''' <summary>The SSTab of TABCTL32.OCX; its Caption is the caption of the current tab.</summary>
    Public Class SSTab
        Inherits ControlObject

        Friend Sub New(ByVal owner As VBControl)
            MyBase.New(owner)
        End Sub

        ''' <summary>
        ''' The current tab. Setting it moves the controls of the other tabs (listed by the .frm's
        ''' Tab(i).Control(j) lines) to Left - 75000 and those of the new tab back, as VB6 does.
        ''' </summary>
        Public Property Tab As Integer
            Get
                Return CInt(Owner.Block.Prop("Tab"))
            End Get
            Set(ByVal value As Integer)
                For t = 0 To Tabs - 1
                    For j = 0 To Owner.Block.Num("Tab(" & t & ").ControlCount") - 1
                        Dim name = CStr(Owner.Block.Prop("Tab(" & t & ").Control(" & j & ")"))
                        For Each c In Owner.Children.Where(Function(x) x.FullName = name)
                            Dim left = c.Block.Num("Left")
                            If (t = value) = (left < 0) Then c.MoveTo(left + If(t = value, 75000, -75000))
                        Next
                    Next
                Next
                Owner.Block.Props("Tab") = value
                If Owner.Drawn IsNot Nothing Then Owner.Drawn.Invalidate()
            End Set
        End Property

        Public ReadOnly Property Tabs As Integer
            Get
                Return CInt(Owner.Block.Prop("Tabs"))
            End Get
        End Property

        Public ReadOnly Property TabsPerRow As Integer
            Get
                Return CInt(Owner.Block.Prop("TabsPerRow"))
            End Get
        End Property

        Public ReadOnly Property TabHeight As Object
            Get
                Return Owner.Block.Prop("TabHeight")
            End Get
        End Property
    End Class
End Namespace

Namespace MSComctlLib
    ''' <summary>The Toolbar of MSCOMCTL.OCX, its buttons from the .frm's BeginProperty Buttons group.</summary>
    Public Class Toolbar
        Inherits ControlObject
        Public ReadOnly Property Buttons As New List(Of Button)

        Friend Sub New(ByVal owner As VBControl)
            MyBase.New(owner)
            For Each g In owner.Block.Groups.Where(Function(x) x.Name = "Buttons").SelectMany(Function(x) x.Groups)
                Buttons.Add(New Button With {.Caption = CStr(g.PropOr("Caption", "")), .ToolTipText = CStr(g.PropOr("ToolTipText", ""))})
            Next
        End Sub

        Public ReadOnly Property ButtonWidth As Object
            Get
                Return Owner.Block.Prop("ButtonWidth")
            End Get
        End Property

        Public ReadOnly Property ButtonHeight As Object
            Get
                Return Owner.Block.Prop("ButtonHeight")
            End Get
        End Property
    End Class

    Public Class Button
        Public Property Caption As String
        Public Property ToolTipText As String
    End Class

    ''' <summary>The StatusBar of MSCOMCTL.OCX, its panels from the .frm's BeginProperty Panels group.</summary>
    Public Class StatusBar
        Inherits ControlObject
        Public ReadOnly Property Panels As New List(Of Panel)

        Friend Sub New(ByVal owner As VBControl)
            MyBase.New(owner)
            For Each g In owner.Block.Groups.Where(Function(x) x.Name = "Panels").SelectMany(Function(x) x.Groups)
                Panels.Add(New Panel With {.Text = CStr(g.PropOr("Text", "")), .ToolTipText = CStr(g.PropOr("ToolTipText", "")), .Width = CInt(g.PropOr("Width", 1440))})
            Next
        End Sub
    End Class

    ''' <summary>A status bar panel; Width in twips (VB6's default 1440).</summary>
    Public Class Panel
        Public Property Text As String
        Public Property ToolTipText As String
        Public Property Width As Integer
    End Class
End Namespace
