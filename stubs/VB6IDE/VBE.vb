' Stand-in for the Visual Basic 6 IDE, the host that loads the add-in (there is no VB6 here):
' "VB6IDE.exe file.vbp [more.vbp]" opens the projects in a main window with the menus File and Tools,
' loads the add-in hgvb6.Connect and answers it through the VBIDE interfaces.

Module Program
    ''' <summary>
    ''' The host's part of loading an add-in: open the projects, show the IDE, create the add-in,
    ''' connect it after startup, and disconnect it when the IDE closes.
    ''' </summary>
    <STAThread>
    Sub Main(ByVal args As String())
        Dim ide As New VBE()
        For Each vbp In args
            ide.OpenProject(vbp)
        Next
        ide.MainForm.Show()

        Dim addIn As VBIDE.IDTExtensibility = CreateObject("hgvb6.Connect")
        Dim custom As Array = New Object() {}
        addIn.OnConnection(ide, VBIDE.vbext_ConnectMode.vbext_cm_AfterStartup, New AddIn(), custom)
        addIn.OnStartupComplete(custom)
        AddHandler ide.MainForm.FormClosing, Sub() addIn.OnDisconnection(VBIDE.vbext_DisconnectMode.vbext_dm_HostShutdown, custom)
        Application.Run(ide.MainForm)
    End Sub
End Module

''' <summary>
''' The IDE: its main window (MainForm: menus File and Tools, the project explorer and the area
''' of the designer windows) and the open projects.
''' </summary>
Public Class VBE
    Implements VBIDE.VBE
    Public ReadOnly MainForm As New Form With {.StartPosition = FormStartPosition.Manual, .Bounds = Screen.PrimaryScreen.WorkingArea}
    Friend ReadOnly Desk As New Panel With {.Dock = DockStyle.Fill, .AutoScroll = True, .BackColor = SystemColors.AppWorkspace}
    Friend ReadOnly DesignerWindows As New List(Of Window)
    Friend ReadOnly Projects As New List(Of VBProject)
    Private ReadOnly _explorer As New ListBox With {.Dock = DockStyle.Left, .Width = 220, .IntegralHeight = False}
    Private ReadOnly _menu As New MenuStrip
    Public ReadOnly Property VBProjects As VBIDE.VBProjects = New VBCollection(Projects) Implements VBIDE.VBE.VBProjects
    ''' <summary>The designer windows opened so far.</summary>
    Public ReadOnly Property Windows As VBIDE.Windows = New VBCollection(DesignerWindows) Implements VBIDE.VBE.Windows
    ''' <summary>The menus by name ("File", "Tools"): CommandBars("Tools").Controls.Add(…) adds a Tools menu item.</summary>
    Public ReadOnly Property CommandBars As Object Implements VBIDE.VBE.CommandBars
    Public ReadOnly Property MainWindow As VBIDE.Window = New Window(MainForm) Implements VBIDE.VBE.MainWindow
    Public ReadOnly Property Events As VBIDE.Events = New Events() Implements VBIDE.VBE.Events
    Public ReadOnly Property Addins As VBIDE.Addins = New Addins() Implements VBIDE.VBE.Addins

    Public Sub New()
        Dim fileMenu As New ToolStripMenuItem("&File")
        _menu.Items.AddRange({fileMenu, New ToolStripMenuItem("&Tools")})
        MainForm.Controls.AddRange({Desk, _explorer, _menu})
        MainForm.MainMenuStrip = _menu
        CommandBars = _menu.Items.OfType(Of ToolStripMenuItem)().ToDictionary(Function(m) m.Text.Replace("&", ""), Function(m) New CommandBar(m))
        Dim fileItems = {New CommandBarButton(fileMenu, "&New Project", Sub() NewProject()),
                         New CommandBarButton(fileMenu, "&Open Project...", AddressOf OpenProjectDialog),
                         New CommandBarButton(fileMenu, "&Close Project", Sub() If Projects.Count > 0 Then CloseProject(Projects(0)))}
        AddHandler _explorer.DoubleClick, Sub() If TypeOf _explorer.SelectedItem Is VBComponent Then CType(_explorer.SelectedItem, VBComponent).Activate()
        ShowProjects()
    End Sub

    ''' <summary>Opens the project of a .vbp file.</summary>
    Public Function OpenProject(ByVal fileName As String) As VBProject
        Return AddProject(New VBProject(Me, Path.GetFullPath(fileName), "Project1"))
    End Function

    ''' <summary>Adds a new project that was never saved (FileName Nothing), named like "Project2".</summary>
    Public Function NewProject() As VBProject
        Dim n = 1
        While Projects.Any(Function(p) p.Name = "Project" & n)
            n += 1
        End While
        Return AddProject(New VBProject(Me, Nothing, "Project" & n))
    End Function

    Private Function AddProject(ByVal project As VBProject) As VBProject
        Projects.Add(project)
        ShowProjects()
        Return project
    End Function

    ''' <summary>Closes a project and its designer windows, then raises its AfterCloseFile.</summary>
    Public Sub CloseProject(ByVal project As VBProject)
        Dim wasDirty = project.IsDirty
        For Each w In project.Components.Select(Function(c) c.OpenWindow).Where(Function(x) x IsNot Nothing)
            DesignerWindows.Remove(w)
            w.Control.Dispose()
        Next
        Projects.Remove(project)
        ShowProjects()
        project.FileEvents.RaiseAfterCloseFile(project, wasDirty)
    End Sub

    Private Sub OpenProjectDialog()
        Using dialog As New OpenFileDialog With {.Filter = "Projects (*.vbp)|*.vbp"}
            If dialog.ShowDialog(MainForm) = DialogResult.OK Then OpenProject(dialog.FileName)
        End Using
    End Sub

    ''' <summary>The start project in the title, the projects and their components in the explorer.</summary>
    Private Sub ShowProjects()
        MainForm.Text = If(Projects.Count > 0, Projects(0).Name & " - ", "") & "VB6 IDE [design]"
        _explorer.Items.Clear()
        For Each p In Projects
            _explorer.Items.Add(p.Name & " (" & If(Path.GetFileName(p.FileName), "not saved") & ")")
            _explorer.Items.AddRange(p.Components.ToArray())
        Next
    End Sub
End Class

Public Class Events
    Implements VBIDE.Events

    ''' <summary>The events of a button that CommandBars(…).Controls.Add gave.</summary>
    Public ReadOnly Property CommandBarEvents(ByVal control As Object) As VBIDE.CommandBarEvents Implements VBIDE.Events.CommandBarEvents
        Get
            Return CType(control, CommandBarButton).Events
        End Get
    End Property

    Public ReadOnly Property FileControlEvents(ByVal project As VBIDE.VBProject) As VBIDE.FileControlEvents Implements VBIDE.Events.FileControlEvents
        Get
            Return CType(project, VBProject).FileEvents
        End Get
    End Property
End Class

Public Class CommandBarEvents
    Implements VBIDE.CommandBarEvents
    Public Event Click As VBIDE._dispCommandBarControlEvents_ClickEventHandler Implements VBIDE.CommandBarEvents.Click

    ''' <summary>Raises Click; True when a handler cancelled the button's own action.</summary>
    Friend Function RaiseClick(ByVal button As CommandBarButton) As Boolean
        Dim handled, cancelDefault As Boolean
        RaiseEvent Click(button, handled, cancelDefault)
        Return cancelDefault
    End Function
End Class

Public Class FileControlEvents
    Implements VBIDE.FileControlEvents
    Public Event AfterCloseFile As VBIDE._dispVBFileControlEvents_AfterCloseFileEventHandler Implements VBIDE.FileControlEvents.AfterCloseFile

    Friend Sub RaiseAfterCloseFile(ByVal project As VBProject, ByVal wasDirty As Boolean)
        RaiseEvent AfterCloseFile(project, VBIDE.vbext_FileType.vbext_ft_Project, project.FileName, wasDirty)
    End Sub
End Class

''' <summary>
''' A menu of the main window as a command bar; Controls is the bar itself, where Add puts a button
''' at the end and Controls(caption or number from 1) finds one.
''' </summary>
Public Class CommandBar
    Private ReadOnly _menu As ToolStripMenuItem

    Friend Sub New(ByVal menu As ToolStripMenuItem)
        _menu = menu
    End Sub

    Public ReadOnly Property Controls As CommandBar
        Get
            Return Me
        End Get
    End Property

    ''' <summary>Only buttons are made here.</summary>
    Public Function Add(Optional ByVal Type As Object = Nothing, Optional ByVal Id As Object = Nothing, Optional ByVal Parameter As Object = Nothing, Optional ByVal Before As Object = Nothing, Optional ByVal Temporary As Object = Nothing) As CommandBarButton
        Return New CommandBarButton(_menu, "", Nothing)
    End Function

    Default Public ReadOnly Property Item(ByVal index As Object) As CommandBarButton
        Get
            Dim buttons = _menu.DropDownItems.OfType(Of ToolStripMenuItem)().Select(Function(m) CType(m.Tag, CommandBarButton)).ToList()
            If TypeOf index Is String Then Return buttons.First(Function(b) b.Caption.Replace("&", "") = CStr(index))
            Return buttons(CInt(index) - 1)
        End Get
    End Property
End Class

''' <summary>
''' A menu item; clicking it (or Execute) raises the Click of its CommandBarEvents, then does its
''' own action unless a handler cancelled it.
''' </summary>
Public Class CommandBarButton
    Friend ReadOnly Events As New CommandBarEvents
    Public ReadOnly MenuItem As New ToolStripMenuItem
    Private ReadOnly _menu As ToolStripMenuItem
    Private ReadOnly _action As Action
    Private _separator As ToolStripSeparator
    Private _style As Integer

    Friend Sub New(ByVal menu As ToolStripMenuItem, ByVal caption As String, ByVal action As Action)
        _menu = menu
        _action = action
        MenuItem.Text = caption
        MenuItem.Tag = Me
        AddHandler MenuItem.Click, Sub() Execute()
        menu.DropDownItems.Add(MenuItem)
    End Sub

    Public Sub Execute()
        If Not Events.RaiseClick(Me) AndAlso _action IsNot Nothing Then _action()
    End Sub

    Public Property Caption As String
        Get
            Return MenuItem.Text
        End Get
        Set(ByVal value As String)
            MenuItem.Text = value
        End Set
    End Property

    ''' <summary>A separator line above the item.</summary>
    Public Property BeginGroup As Boolean
        Get
            Return _separator IsNot Nothing
        End Get
        Set(ByVal value As Boolean)
            If value AndAlso _separator Is Nothing Then
                _separator = New ToolStripSeparator()
                _menu.DropDownItems.Insert(_menu.DropDownItems.IndexOf(MenuItem), _separator)
            ElseIf Not value AndAlso _separator IsNot Nothing Then
                _menu.DropDownItems.Remove(_separator)
                _separator = Nothing
            End If
        End Set
    End Property

    ''' <summary>1 icon only, 2 caption only, otherwise icon and caption.</summary>
    Public Property Style As Integer
        Get
            Return _style
        End Get
        Set(ByVal value As Integer)
            _style = value
            MenuItem.DisplayStyle = If(value = 1, ToolStripItemDisplayStyle.Image, If(value = 2, ToolStripItemDisplayStyle.Text, ToolStripItemDisplayStyle.ImageAndText))
        End Set
    End Property

    ''' <summary>Puts the button's face, a 16x16 picture (blank when it has none), on the clipboard.</summary>
    Public Sub CopyFace()
        Clipboard.SetImage(If(MenuItem.Image, New Bitmap(16, 16)))
    End Sub

    ''' <summary>Takes the picture on the clipboard as the button's face.</summary>
    Public Sub PasteFace()
        Dim face = Clipboard.GetImage()
        If face Is Nothing Then Throw New InvalidOperationException("There is no picture on the clipboard")
        MenuItem.Image = face
    End Sub

    Public Sub Delete()
        BeginGroup = False
        _menu.DropDownItems.Remove(MenuItem)
    End Sub
End Class

Public Class AddIn
    Implements VBIDE.AddIn
End Class

Public Class Addins
    Implements VBIDE.Addins

    ''' <summary>Reads the list of add-ins again; this IDE loads only the one of its Main.</summary>
    Public Sub Update() Implements VBIDE.Addins.Update
    End Sub
End Class
