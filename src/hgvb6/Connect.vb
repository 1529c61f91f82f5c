' Adds a "Help Generator" button to the VB6 IDE's Tools command bar when the add-in connects, and
' removes it and releases the IDE object when it disconnects. A click runs OpenStartUpDialog. That
' method checks that every open project is saved, copies the output settings from AddinStartForm
' into AppSettings and hands the IDE object to a new Processor. The IDE object is kept in a shared
' field so other code can reach it through ApplicationObject. A second run for the same
' start-project file is refused until that file is closed, because the file-close handler clears
' the stored name.
Option Explicit On

Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports System.IO
Imports hgaddin2
Imports hgaddin2.Utils
Imports System.Windows.Forms
Imports System.Drawing

Namespace hgvb6
''' <summary>
''' The object for implementing an Add-in.
''' </summary>
<ProgId("hgvb6.Connect"), ComClass("BAAE90A1-15CA-45BF-9E81-26AE2F7745AD", "8E9950F2-EBE5-421B-9620-4ECEC3FB2B08")> _
Public Class Connect
    Implements VBIDE.IDTExtensibility

#Region " Public Methods "

    ''' <summary>
    ''' Implements the constructor for the Add-in object.
    ''' Place your initialization code within this method.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Called when the list of Add-ins changes.
    ''' </summary>
    ''' <param name="custom"></param>
    Public Sub OnAddInsUpdate(ByRef custom As System.Array) Implements VBIDE.IDTExtensibility.OnAddInsUpdate

    End Sub

    ''' <summary>
    ''' Occurs when the Add-in is initially connected.
    ''' </summary>
    ''' <param name="VBInst">The host application root object.</param>
    ''' <param name="ConnectMode">Describes how the Add-in is being loaded.</param>
    ''' <param name="AddInInst">The Add-in object itself.</param>
    ''' <param name="custom">Unused.</param>
    Public Sub OnConnection(ByVal VBInst As Object, ByVal ConnectMode As VBIDE.vbext_ConnectMode, ByVal AddInInst As VBIDE.AddIn, ByRef custom As System.Array) Implements VBIDE.IDTExtensibility.OnConnection
        ' Any failure while building the button is swallowed, which leaves the add-in loaded
        ' without a menu entry.
        Try
            _applicationObject = CType(VBInst, VBIDE.VBE)
            ' The last argument is the Office Temporary flag, so the button is not saved with the
            ' command bar and is recreated on every connection.
            _mnuHelpGenerator = _applicationObject.CommandBars("Tools").Controls.Add(msoControlButton, , , , True)
            _mnuHelpGenerator.Caption = "Help Generator"
            _mnuHelpGenerator.BeginGroup = True
            _mnuHelpGenerator.Style = msoButtonIconAndCaption
            ' The icon is applied through the clipboard by SetImage; if that fails, the button
            ' simply has no picture.
            SetImage(_mnuHelpGenerator, My.Resources.HelpGenerator16)
            ' The wrapper is stored in a WithEvents field so that clicks on the button reach
            ' _mnuHandlerHelpGenerator_Click.
            _mnuHandlerHelpGenerator = _applicationObject.Events.CommandBarEvents(_mnuHelpGenerator)

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Called when the Add-in is unloaded.
    ''' </summary>
    ''' <param name="RemoveMode">Describes how the Add-in is being unloaded.</param>
    ''' <param name="custom">Unused.</param>
    Public Sub OnDisconnection(ByVal RemoveMode As VBIDE.vbext_DisconnectMode, ByRef custom As System.Array) Implements VBIDE.IDTExtensibility.OnDisconnection
        ' The button is deleted while the VBE object is still held, and only then is the VBE
        ' object released, also when there is no button to delete.
        Try
            _mnuHelpGenerator.Delete()
        Catch ex As Exception
        End Try
        Try
            ' The references are cleared first; ReleaseComObject then drops this add-in's hold on
            ' the IDE object.
            _mnuHelpGenerator = Nothing
            _mnuHandlerHelpGenerator = Nothing
            _fileControlHandler = Nothing
            Marshal.ReleaseComObject(_applicationObject)
            _applicationObject = Nothing
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Called after OnConnection when the add-in is added to the environment 
    ''' at design time.
    ''' </summary>
    ''' <param name="custom">Not used</param>
    Public Sub OnStartupComplete(ByRef custom As System.Array) Implements VBIDE.IDTExtensibility.OnStartupComplete
    End Sub

#End Region

#Region " Other Procedures "

    ''' <summary>
    ''' handled and CancelDefault are left unchanged.
    ''' </summary>
    Private Sub _mnuHandlerHelpGenerator_Click(ByVal CommandBarControl As Object, ByRef handled As Boolean, ByRef CancelDefault As Boolean) Handles _mnuHandlerHelpGenerator.Click
        OpenStartUpDialog()
    End Sub



    Private Sub OpenStartUpDialog()
        ' Make sure the VBIDE is fully updated or the demand built forms may not
        ' be correct.
        _applicationObject.Addins.Update()


        ' This becomes False as soon as one project has no file name or has unsaved changes. The
        ' loop then reports that project and stops, so at most one message is shown.
        Dim doCheckSave As Boolean = True
        ' A "Help Generator" folder under the user's roaming application data is ensured on every
        ' click, even when the checks below end the run.
        Dim appDataFolder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Help Generator")
        If Not Directory.Exists(appDataFolder) Then
            Directory.CreateDirectory(appDataFolder)
        End If


        ' With no project loaded there is no StartProject to process.
        If _applicationObject.VBProjects.Count = 0 Then
            MessageBox.Show("Open any project or project group", AppSettings.AppProduct, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub

        End If

        For Each VBP As VBIDE.VBProject In _applicationObject.VBProjects
            If VBP.FileName Is Nothing Then
                doCheckSave = False
            End If

            If Not VBP.Saved Then
                doCheckSave = False
            End If
            If Not doCheckSave Then
                MessageBox.Show("Project %1 is not saved".Replace("%1", VBP.Name), AppSettings.AppProduct, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If
        Next


        ' The handler is hooked to the start project before the repeat check below, so closes in
        ' that project are seen even when this run is refused. Assigning a new object replaces the
        ' previous event binding.
        _fileControlHandler = _applicationObject.Events.FileControlEvents(_applicationObject.VBProjects.StartProject)

        Dim VBPName As String = _applicationObject.VBProjects.StartProject.FileName
        ' Compared by full file name. A match means the last started run was for this project and
        ' its file has not been closed since.
        If VBPName = _lastVBProjectFile Then
            MessageBox.Show("Help Generator was already running for this VB project." + vbCrLf + "Please reopen the project if you want to run Help Generator again.", AppSettings.AppProduct, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If


        Using startForm As New AddinStartForm()
            ' When CheckLicense returns False, no form is shown and the method ends without a
            ' message.
            If CheckLicense(AppSettings.AppProduct) Then
                With startForm
                    .ShowInTaskbar = False
                    .StartPosition = FormStartPosition.CenterParent
                    .ProjectName = _applicationObject.VBProjects.StartProject.Name
                    If .ShowDialog() = DialogResult.OK Then

                        ' Pending window messages, such as repainting where the dialog was, are
                        ' handled before the long processing begins.
                        Application.DoEvents()
                        ' Defaults are restored first so that values from an earlier run do not
                        ' carry over; only the five dialog values are then set.
                        AppSettings.ResetParameters()
                        AppSettings.HelpProjectFile = .HelpProjectFile
                        AppSettings.RootFolder = .RootFolder
                        AppSettings.HelpProvider = .HelpProvider
                        AppSettings.AddJavaScript = .AddJavaScript
                        AppSettings.FramePage = .FramePage
                        ' If creation fails, the error is reported and the check below skips the
                        ' run, so Processor never starts without an output folder.
                        If Not Directory.Exists(AppSettings.RootFolder) Then
                            Try
                                IO.Directory.CreateDirectory(AppSettings.RootFolder)
                            Catch ex As Exception
                                Processor.ReportError(ex)
                            End Try
                        End If


                        If Directory.Exists(AppSettings.RootFolder) Then
                            _processor = New Processor()
                            _processor.Start(_applicationObject)
                            ' The file name is recorded only after processing was started, so a
                            ' refused or failed setup does not block the next click.
                            _lastVBProjectFile = _applicationObject.VBProjects.StartProject.FileName
                        End If
                    End If
                End With
            End If
        End Using
    End Sub


#Region " Enums "

    Private Enum vbextFileTypes
        vbextFileTypeForm
        vbextFileTypeModule
        vbextFileTypeClass
        vbextFileTypeProject
        vbextFileTypeExe
        vbextFileTypeFrx
        vbextFileTypeRes
        vbextFileTypeUserControl
        vbextFileTypePropertyPage
        vbextFileTypeDocObject
        vbextFileTypeBinary
        vbextFileTypeGroupProject
        vbextFileTypeDesigners
    End Enum

#End Region

#End Region

    ''' <summary>
    ''' Values of the Office MsoControlType and MsoButtonStyle members of the same names, passed
    ''' late-bound to Controls.Add and Style.
    ''' </summary>
    Friend Const msoControlButton As Integer = 1
    Friend Const msoButtonIconAndCaption As Integer = 3

    Private _processor As Processor
    Private _lastVBProjectFile As String = String.Empty
    ''' <summary>
    ''' Shared, so every Connect instance and the ApplicationObject property see the same IDE
    ''' object. It is Nothing before OnConnection and after OnDisconnection.
    ''' </summary>
    Private Shared _applicationObject As VBIDE.VBE
    Private WithEvents _mnuHandlerHelpGenerator As VBIDE.CommandBarEvents
    ''' <summary>
    ''' Held as Object so the Office command bar members are reached by late binding.
    ''' </summary>
    Private _mnuHelpGenerator As Object

    Friend Shared ReadOnly Property ApplicationObject() As VBIDE.VBE
        Get
            Return _applicationObject
        End Get
    End Property

    ''' <summary>
    ''' CopyFace puts the button's current face on the clipboard, the icon is drawn over it, and
    ''' PasteFace loads the result back, replacing the clipboard contents on the way. If the
    ''' clipboard holds no image, GetImage returns Nothing and the exception raised in JoinImages is
    ''' swallowed.
    ''' </summary>
    Private Sub SetImage(ByVal button As Object, ByVal icon As Image)
        Try
            button.CopyFace()
            Dim pic1 As Image = Clipboard.GetImage()
            Clipboard.SetDataObject(JoinImages(pic1, icon))
            button.PasteFace()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Draws pic2 unscaled at the top-left corner of Pic1 and returns Pic1 itself, modified in
    ''' place. For example, a 16x16 icon covers only the top-left 16x16 pixels of a larger face.
    ''' </summary>
    Private Function JoinImages(ByVal Pic1 As Image, ByVal pic2 As Image) As Image
        Dim g As Graphics = Graphics.FromImage(Pic1)
        Dim ia As Imaging.ImageAttributes = New Imaging.ImageAttributes()
        Dim map(0) As Imaging.ColorMap
        map(0) = New Imaging.ColorMap
        ' Pure red pixels of the icon are drawn as green; all other colors pass through the remap
        ' untouched.
        map(0).OldColor = Color.Red
        map(0).NewColor = Color.Green
        ia.SetRemapTable(map)

        ' This is an identity matrix, so colors and alpha are unchanged apart from the
        ' red-to-green remap.
        Dim colorMatrixElements()() As Single = {New Single() {1, 0, 0, 0, 0}, _
        New Single() {0, 1, 0, 0, 0}, _
        New Single() {0, 0, 1, 0, 0}, _
        New Single() {0, 0, 0, 1, 0}, _
           New Single() {0, 0, 0, 0, 1}}

        Dim colorMatrix As New Imaging.ColorMatrix(colorMatrixElements)
        ia.SetColorMatrix(colorMatrix)

        g.DrawImage(pic2, New Rectangle(0, 0, pic2.Width, pic2.Height),
                  0, 0, pic2.Width, pic2.Height, GraphicsUnit.Pixel, ia)

        g.Dispose()
        Return Pic1
    End Function

    Private WithEvents _fileControlHandler As VBIDE.FileControlEvents
    ''' <summary>
    ''' Closing the project file that was last processed clears the record, so the next click may
    ''' run again for it.
    ''' </summary>
    Private Sub _fileControlHandler_AfterCloseFile(ByVal VBProject As VBIDE.VBProject, ByVal FileType As VBIDE.vbext_FileType, ByVal FileName As String, ByVal WasDirty As Boolean) Handles _fileControlHandler.AfterCloseFile
        If FileName = _lastVBProjectFile Then
            _lastVBProjectFile = String.Empty
        End If
    End Sub
End Class
End Namespace
