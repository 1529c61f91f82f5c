Imports System.Drawing

Namespace hgaddin2
''' <summary>
''' The settings dialog shown before a run: the help project, the output folder, the help file
''' name, the frame page and whether the pages get the script.
''' </summary>
Public Class AddinStartForm
    Inherits Form

    Friend lblProjectName As New Label With {.AutoSize = True, .Location = New Point(12, 12)}
    Friend txtHelpProjectFile As New TextBox
    Friend txtRootFolder As New TextBox
    Friend txtHelpProvider As New TextBox
    Friend txtFramePage As New TextBox
    Friend chkAddJavaScript As New CheckBox With {.Text = "Add JavaScript to the pages", .AutoSize = True, .Location = New Point(160, 152)}
    Friend btnOK As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Location = New Point(284, 184)}
    Friend btnCancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Location = New Point(368, 184)}
    Private _projectName As String = ""

    ''' <summary>
    ''' Enter presses OK and Escape presses Cancel; both buttons set a DialogResult, so either one
    ''' closes the dialog when it is shown with ShowDialog.
    ''' </summary>
    Public Sub New()
        Text = AppSettings.AppProduct
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ClientSize = New Size(456, 220)
        Controls.Add(lblProjectName)
        ' The rows are 28 pixels apart, from 40 to 124, below the project label at 12; the check
        ' box at 152 and the buttons at 184 continue that spacing within the client height of 220.
        AddRow("Help project file (.hhp):", txtHelpProjectFile, 40)
        AddRow("Output folder:", txtRootFolder, 68)
        AddRow("Help file (.chm):", txtHelpProvider, 96)
        AddRow("Frame page:", txtFramePage, 124)
        Controls.AddRange(New Control() {chkAddJavaScript, btnOK, btnCancel})
        AcceptButton = btnOK
        CancelButton = btnCancel
    End Sub

    ''' <summary>
    ''' The caption sits 3 pixels lower than its box so that their texts line up; each box starts at
    ''' 160 and is 284 wide, so it ends at 444 and leaves a 12-pixel margin in the 456-wide client
    ''' area.
    ''' </summary>
    Private Sub AddRow(ByVal caption As String, ByVal box As TextBox, ByVal top As Integer)
        Controls.Add(New Label With {.Text = caption, .AutoSize = True, .Location = New Point(12, top + 3)})
        box.SetBounds(160, top, 284, 20)
        Controls.Add(box)
    End Sub

    ''' <summary>
    ''' Setting this also writes "Project: " and the value into the top label, so the label always
    ''' shows the last name given.
    ''' </summary>
    Public Property ProjectName As String
        Get
            Return _projectName
        End Get
        Set(ByVal value As String)
            _projectName = value
            lblProjectName.Text = "Project: " & value
        End Set
    End Property

    ''' <summary>
    ''' This and the next three properties return the box text as typed, with no trimming or checks,
    ''' and "" when the box is left empty.
    ''' </summary>
    Public ReadOnly Property HelpProjectFile As String
        Get
            Return txtHelpProjectFile.Text
        End Get
    End Property

    Public ReadOnly Property RootFolder As String
        Get
            Return txtRootFolder.Text
        End Get
    End Property

    Public ReadOnly Property HelpProvider As String
        Get
            Return txtHelpProvider.Text
        End Get
    End Property

    Public ReadOnly Property FramePage As String
        Get
            Return txtFramePage.Text
        End Get
    End Property

    Public ReadOnly Property AddJavaScript As Boolean
        Get
            Return chkAddJavaScript.Checked
        End Get
    End Property
End Class
End Namespace
