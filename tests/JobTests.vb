Imports System.Drawing
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports hgaddin2
Imports hgvb6

''' <summary>
''' One test a job, each through the add-in as the IDE stand-in loads it, on a copy of
''' examples/Project1.
''' </summary>
Public Class JobTests
    ''' <summary>
    ''' Each test gets its own folder, because xUnit makes a new instance of the class for every
    ''' test. The GUID in "N" format is 32 hex digits without dashes, so parallel or repeated runs
    ''' never share a folder.
    ''' </summary>
    Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), "hgvb6-jobs-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _vbp As String = Path.Combine(_dir, "Project1.vbp")
    Private ReadOnly _hhp As String = Path.Combine(_dir, "Help", "Project1.hhp")

    Public Sub New()
        ' Goes four folders up from the test output folder, such as tests/bin/Debug/net48, to
        ' reach the repository root, then into examples/Project1. GetFullPath removes the ".."
        ' parts, so every path that GetFiles returns starts with exactly this text.
        Dim example = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "examples", "Project1"))
        For Each f In Directory.GetFiles(example, "*", SearchOption.AllDirectories)
            ' Removing the example path and its separator leaves the relative path. For example,
            ' ".../examples/Project1/Forms/frmAbout.frm" becomes "Forms/frmAbout.frm", and that is
            ' then placed under _dir.
            Dim target = Path.Combine(_dir, f.Substring(example.Length + 1))
            ' File.Copy does not create folders, so subfolders such as Forms and Help are made
            ' first.
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            File.Copy(f, target)
        Next
        ' The output folder is "opened" by a stand-in xdg-open that records it.
        Dim bin = Directory.CreateDirectory(Path.Combine(_dir, "bin")).FullName
        ' Writes a shell script named xdg-open that appends its first argument to bin/opened.txt.
        ' GenerateWithoutHelpProject reads that file to learn which folder the add-in asked to
        ' open.
        File.WriteAllText(Path.Combine(bin, "xdg-open"), "#!/bin/sh" & vbLf & "echo ""$1"" >> """ & Path.Combine(bin, "opened.txt") & """" & vbLf)
        ' The script needs the execute bit. WaitForExit makes sure chmod has finished before any
        ' test runs the generator.
        Process.Start("chmod", "+x """ & Path.Combine(bin, "xdg-open") & """").WaitForExit()
        ' ":" is the Unix PATH separator. Putting bin first makes this script win over any
        ' xdg-open installed on the system. The variable belongs to the whole process, and each
        ' test instance adds its own folder in front.
        Environment.SetEnvironmentVariable("PATH", bin & ":" & Environment.GetEnvironmentVariable("PATH"))
    End Sub

    ''' <summary>The host's part: the IDE with the projects, and the add-in connected.</summary>
    Private Function Connect(ide As VBE, ByRef addIn As Object) As VBE
        ' Shows the main form so that its menu strip exists, with real handles, before the add-in
        ' connects.
        ide.MainForm.Show()
        ' The add-in is created by its ProgID, so it is typed Object and every call on it is late
        ' bound.
        addIn = CreateObject("hgvb6.Connect")
        ' Calls the add-in in the order a host does: OnConnection (IDE, mode 0, an AddIn, an empty
        ' custom array), then OnStartupComplete. Because addIn is ByRef, callers keep the instance
        ' to call OnDisconnection later or to reach its private fields.
        addIn.OnConnection(ide, 0, New AddIn(), New Object() {})
        addIn.OnStartupComplete(New Object() {})
        Return ide
    End Function

    ''' <summary>
    ''' Takes the second top-level menu, which is Tools. OfType drops separators and any other
    ''' non-menu items before the captions are read.
    ''' </summary>
    Private Shared Function ToolsItems(ide As VBE) As String()
        Return CType(ide.MainForm.MainMenuStrip.Items(1), ToolStripMenuItem).DropDownItems.OfType(Of ToolStripMenuItem).Select(Function(m) m.Text).ToArray()
    End Function

    ''' <summary>
    ''' The IDE with Project1 open and the add-in connected, then Processor.Start as the dialog's OK
    ''' starts it, behind the licence check; gives back the message boxes it answered.
    ''' </summary>
    Private Function Generate(root As String, Optional hhp As String = "", Optional helpFile As String = "", Optional script As Boolean = False, Optional answer As String = "OK") As Dialogs
        ' Declared outside the lambda so the caller can read it afterwards. UI.Run waits until the
        ' lambda has finished, so the assignment is done by the time Run returns.
        Dim dialogs As Dialogs = Nothing
        UI.Run(Sub()
                   ' Made on the UI thread: its timer ticks only through that thread's message loop.
                   dialogs = New Dialogs() With {.Answer = answer}
                   ' Dispose only stops the timer, so Texts can still be read after the Using
                   ' block ends.
                   Using dialogs
                       Dim addIn As Object = Nothing
                       Dim ide = Connect(New VBE(), addIn)
                       ide.OpenProject(_vbp)
                       ' AppSettings holds the settings across tests, so they are reset before
                       ' this job's four values are set. Otherwise a value left by an earlier test
                       ' would leak into this run.
                       AppSettings.ResetParameters()
                       AppSettings.HelpProjectFile = hhp
                       AppSettings.RootFolder = root
                       AppSettings.HelpProvider = helpFile
                       AppSettings.AddJavaScript = script
                       ' The output root is created beforehand, as the settings dialog would have
                       ' it.
                       Directory.CreateDirectory(root)
                       ' Start is not public, so reflection calls it on a new Processor with the
                       ' IDE as its only argument. An exception it throws arrives wrapped in
                       ' TargetInvocationException, and UI.Run rethrows that on the test thread.
                       GetType(Processor).GetMethod("Start", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(New Processor(), {ide})
                       ' Disposing the main form tears down this run's IDE windows. The UI thread
                       ' is shared, so the next test then starts with no leftover forms.
                       ide.MainForm.Dispose()
                   End Using
               End Sub)
        Return dialogs
    End Function

    <Fact>
    Public Sub LoadAndUnload()
        UI.Run(Sub()
                   Dim addIn As Object = Nothing
                   Dim ide = Connect(New VBE(), addIn)
                   ' Connecting adds the command to the Tools menu, and OnDisconnection with mode
                   ' 0 is expected to remove it again.
                   Assert.Contains("Help Generator", ToolsItems(ide))
                   Assert.Equal(New Size(16, 16), My.Resources.HelpGenerator16.Size)
                   addIn.OnDisconnection(0, New Object() {})
                   Assert.DoesNotContain("Help Generator", ToolsItems(ide))
                   ide.MainForm.Dispose()
               End Sub)
    End Sub

    <Fact>
    Public Sub ClickChecksProjectsThenLicence()
        UI.Run(Sub()
                   Using dialogs As New Dialogs()
                       Dim addIn As Object = Nothing
                       Dim ide = Connect(New VBE(), addIn)
                       ' Each click runs the Tools command through CommandBars, the same way a
                       ' user's menu click reaches the add-in.
                       Dim click = Sub() ide.CommandBars("Tools").Controls("Help Generator").Execute()
                       click()
                       ' A new project has no .vbp file, so it counts as not saved. That produces
                       ' the second of the expected messages.
                       Dim unsaved = ide.NewProject()
                       click()
                       ide.CloseProject(unsaved)
                       Dim project = ide.OpenProject(_vbp)
                       ' A run finished on this start project refuses another until it is closed.
                       addIn.GetType().GetField("_lastVBProjectFile", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(addIn, _vbp)
                       ' With _lastVBProjectFile already set to this project's .vbp, this click
                       ' must be refused as a repeat run.
                       click()
                       ide.CloseProject(project)
                       ' Closing and reopening the project clears the refusal. The fourth click
                       ' therefore passes the project checks and stops only at the licence check.
                       ide.OpenProject(_vbp)
                       click()
                       Assert.Equal({"Help Generator: Open any project or project group",
                                     "Help Generator: Project " & unsaved.Name & " is not saved",
                                     "Help Generator: Help Generator was already running for this VB project." & vbCrLf & "Please reopen the project if you want to run Help Generator again.",
                                     "Help Generator: No licence found for Help Generator"}, dialogs.Texts)
                       ' None of the four clicks may get as far as writing output, so the project
                       ' folder must have no xml folder.
                       Assert.False(Directory.Exists(Path.Combine(_dir, "xml")))
                       ide.MainForm.Dispose()
                   End Using
               End Sub)
    End Sub

    <Fact>
    Public Sub SettingsDialog()
        UI.Run(Sub()
                   Using dialogs As New Dialogs(), form As New AddinStartForm()
                       ' The timer gives the modal settings form to this handler. It fills every
                       ' field and clicks OK, so ShowDialog returns OK without any user.
                       dialogs.OnDialog = Sub(f)
                                              Dim d = CType(f, AddinStartForm)
                                              d.txtHelpProjectFile.Text = _hhp
                                              d.txtRootFolder.Text = Path.Combine(_dir, "out")
                                              d.txtHelpProvider.Text = "Project1.chm"
                                              d.chkAddJavaScript.Checked = True
                                              d.btnOK.PerformClick()
                                          End Sub
                       form.ProjectName = "Project1"
                       ' The FramePage set here must be replaced by the dialog's empty value,
                       ' which the assertion after the copy checks.
                       AppSettings.FramePage = "old.htm"
                       Assert.Equal(DialogResult.OK, form.ShowDialog())
                       AppSettings.ResetParameters()
                       AppSettings.HelpProjectFile = form.HelpProjectFile
                       AppSettings.RootFolder = form.RootFolder
                       AppSettings.HelpProvider = form.HelpProvider
                       AppSettings.AddJavaScript = form.AddJavaScript
                       AppSettings.FramePage = form.FramePage
                       Assert.Equal("", AppSettings.FramePage)
                       ' Uses And, not AndAlso, to check both flags. A non-empty HelpProvider is
                       ' expected to turn AddHelpProvider on.
                       Assert.True(AppSettings.AddJavaScript And AppSettings.AddHelpProvider)
                       Assert.Equal(Path.Combine(_dir, "out", "images"), AppSettings.PictureFolder)
                       Assert.True(Directory.Exists(AppSettings.XmlFolder))
                       ' The map file is expected beside the help project file, in Help, not in
                       ' the output root.
                       Assert.Equal(Path.Combine(_dir, "Help", "map.h"), AppSettings.MapFile)
                   End Using
               End Sub)
    End Sub

    <Fact>
    Public Sub GenerateWithoutHelpProject()
        Dim root = Path.Combine(_dir, "out")
        ' An empty help project and help file make the job write pages only into root. The
        ' finishing message counts the 3 components that have designers.
        Assert.Contains("Process completed: Help topic pages and screenshots are created for the 3 forms", Generate(root).AllText())
        For Each name In {"frmMain", "frmAbout", "ctlPicker"}
            Assert.True(File.Exists(Path.Combine(root, "xml", name & ".xml")), name)
            Using picture As New Bitmap(Path.Combine(root, "images", name & ".png"))
                ' Reads one row across the middle of each picture. A capture of a single colour,
                ' such as an empty window, gives one distinct value and fails.
                Assert.True(Enumerable.Range(0, picture.Width).Select(Function(x) picture.GetPixel(x, picture.Height \ 2).ToArgb()).Distinct().Count() > 1, name & " is blank")
            End Using
        Next
        Dim page = File.ReadAllText(Path.Combine(root, "frmMain.htm"))
        Using picture As New Bitmap(Path.Combine(root, "images", "frmMain.png"))
            Assert.True(picture.Width >= 480 AndAlso picture.Height >= 360, picture.Size.ToString())
            ' Below the menu bar the hotspot of the text box beside "First name" lies on the white box.
            Dim box = Regex.Matches(page, "coords=""(\d+),(\d+),(\d+),(\d+)"" href=""#Label1""").Cast(Of Match)().Last().Groups
            ' Samples the centre of the rectangle. For example, coords 80,49,180,69 give the pixel
            ' (130,59), which must be white.
            Assert.Equal(Color.White.ToArgb(), picture.GetPixel((CInt(box(1).Value) + CInt(box(3).Value)) \ 2, (CInt(box(2).Value) + CInt(box(4).Value)) \ 2).ToArgb())
        End Using
        For Each caption In {"<title>Customer</title>", "images/frmMain.png", "First name", "Gender", "General", "Address", "Options", "Open", "Ready", "Exit"}
            Assert.Contains(caption, page)
        Next
        ' At least ten hotspots are expected, one for each control listed above or more.
        Assert.True(Regex.Matches(page, "<area ").Count >= 10)
        Assert.Contains("<a name=""chkNews""><b>Send newsletter</b></a>", page)
        ' forms.htm is written only when there is a help project to link it into.
        Assert.False(File.Exists(Path.Combine(root, "forms.htm")))
        Assert.Equal(root, File.ReadAllText(Path.Combine(_dir, "bin", "opened.txt")).Trim())
        ' Ordinal order puts upper-case names before lower-case ones, which is why "Toolbar1.png"
        ' comes before "ctlPicker.png".
        Assert.Equal({"Frame1.png", "Frame2.png", "SSTab1_0.png", "SSTab1_1.png", "SSTab1_2.png", "StatusBar1.png", "Toolbar1.png", "ctlPicker.png", "frmAbout.png", "frmMain.png"},
                     Directory.GetFiles(Path.Combine(root, "images")).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f, StringComparer.Ordinal))
        ' The pages of the tab control inside the Details frame are cut where the frame puts them, one a page.
        Assert.Equal(3, {"SSTab1_0", "SSTab1_1", "SSTab1_2"}.Select(Function(n) Convert.ToBase64String(File.ReadAllBytes(Path.Combine(root, "images", n & ".png")))).Distinct().Count())
        ' In the frame's map each page's area is the tab control's.
        Dim tabArea = Function(n As String) Regex.Match(page, "coords=""([\d,]+)"" href=""#" & n & """").Groups(1).Value
        Assert.All({"SSTab1_0", "SSTab1_1", "SSTab1_2"}, Sub(n) Assert.Equal(tabArea("SSTab1"), tabArea(n)))

        ' Without the stylesheet each form is reported and gets no page.
        Dim xsl = AppSettings.Forms2htmlFile
        ' Moving the stylesheet away makes it missing for the second run. The Finally block moves
        ' it back even when the assertion fails, so later tests still find it.
        File.Move(xsl, xsl & ".away")
        Try
            Assert.Contains(": File " & xsl & " not found", Generate(Path.Combine(_dir, "out2")).AllText())
        Finally
            File.Move(xsl & ".away", xsl)
        End Try
        Assert.Empty(Directory.GetFiles(Path.Combine(_dir, "out2"), "*.htm"))
    End Sub
    <Fact>
    Public Sub GenerateIntoHelpProject()
        Dim help = Path.GetDirectoryName(_hhp)
        ' The HelpEditor test program is built beside the tests. It is expected to record the file
        ' it was asked to open in opened.txt, in its own folder.
        Dim editor = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "stubs", "HelpEditor", "bin", "Debug", "net48", "HelpEditor.exe"))
        Dim opened = Path.Combine(Path.GetDirectoryName(editor), "opened.txt")
        ' Deleting the old record means the polling loop below can only be satisfied by this
        ' test's launch.
        File.Delete(opened)
        Dim index As String = Nothing
        ' The add-in finds the editor through this registry value. The whole key is deleted in
        ' Finally, so no other test sees it.
        Microsoft.Win32.Registry.SetValue("HKEY_CURRENT_USER\Software\Help Generator\HelpEditor", "Path", editor)
        Try
            ' Runs the same job twice. The index is saved after the first pass, because the
            ' assertions below check that one pass writes each entry only once.
            For pass = 1 To 2
                ' Passing a help project, a .chm help file and script=True exercises every output
                ' that the first test leaves out.
                Assert.Contains("Process completed", Generate(help, _hhp, Path.Combine(help, "Project1.chm"), True).AllText())
                If pass = 1 Then index = File.ReadAllText(Path.Combine(help, "Project1.hhk"))
            Next
        Finally
            Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree("Software\Help Generator")
        End Try
        Assert.True(File.Exists(Path.Combine(help, "forms.htm")))
        Assert.Matches("<param name=""Name"" value=""Forms"">", File.ReadAllText(Path.Combine(help, "Project1.hhc")))
        ' Each page's entries are written once in a run; the second run makes pages of new names.
        For Each keyword In {"Customer", "About Project1", "First name", "Send newsletter", "Value"}
            Assert.Equal(1, Regex.Matches(index, "value=""" & keyword & """").Count)
        Next
        ' The generator writes context IDs back into the form sources: 130 for frmMain and 120 for
        ' frmAbout.
        Assert.Matches("HelpContextID\s*=\s*130", File.ReadAllText(Path.Combine(_dir, "frmMain.frm")))
        Assert.Matches("HelpContextID\s*=\s*120", File.ReadAllText(Path.Combine(_dir, "Forms", "frmAbout.frm")))
        ' The project file gets the help file relative to the project folder, through
        ' VBProject.SaveAs.
        Assert.Contains("HelpFile=""Project1.chm""", File.ReadAllText(_vbp))
        Assert.Contains("IDH_frmMain", File.ReadAllText(Path.Combine(help, "alias.h")))
        ' The optional "_1" accepts a suffixed alias name, as a second pass may add one.
        Assert.Matches("IDH_frmMain(_1)?\s+130", File.ReadAllText(Path.Combine(help, "map.h")))
        For Each name In {"alias.h", "map.h"}
            ' Exactly one backup of each header file is expected, even after two passes.
            Assert.Single(Directory.GetFiles(help, name & ".*.bak"))
        Next
        Assert.Equal(_dir, File.ReadAllText(Path.Combine(help, "CopyHelpFileTo.txt")).Trim())
        ' AddJavaScript puts a script block at the very end of each page's body.
        Assert.EndsWith("</script></body></html>", File.ReadAllText(Path.Combine(help, "frmMain.htm")).Trim())
        Assert.True(File.Exists(Path.Combine(help, "help.htm")))
        ' The editor is a separate process that starts on its own schedule, so the test polls
        ' every 100 ms for at most 20 seconds.
        Dim deadline = Date.Now.AddSeconds(20)
        While Not File.Exists(opened) AndAlso Date.Now < deadline
            Threading.Thread.Sleep(100)
        End While
        Assert.Contains(_hhp, File.ReadAllText(opened))
    End Sub

    <Fact>
    Public Sub ReadOnlyFilesAskFirst()
        ' One read-only component file counts as not checked out and triggers the source-control
        ' question.
        File.SetAttributes(Path.Combine(_dir, "ctlPicker.ctl"), FileAttributes.ReadOnly)
        ' Answering "No" declines it. The job must then stop before it makes any pictures.
        Dim dialogs = Generate(Path.Combine(_dir, "out"), answer:="No")
        Assert.StartsWith("Under Source Control: One or more project items have not been checked out.", dialogs.Texts(0))
        Assert.Equal("Process fail: Help topic pages are not created", dialogs.Texts.Last())
        Assert.False(Directory.Exists(Path.Combine(_dir, "out", "images")))
    End Sub

    <Fact>
    Public Sub ErrorsAreLogged()
        Dim root = Path.Combine(_dir, "out")
        Directory.CreateDirectory(root)
        ' A plain file named images sits where the picture folder has to be created, which forces
        ' an IOException during the job.
        File.WriteAllText(Path.Combine(root, "images"), "a file where the picture folder belongs")
        Dim log = ExceptionManager.UnhandledExceptionManager.LogFile
        ' Records the log's current length, or 0 if there is no log yet, so only text written by
        ' this run is examined.
        Dim before = If(File.Exists(log), File.ReadAllText(log).Length, 0)
        Assert.Contains("Help Generator: There was an error in hgvb6.", Generate(root).AllText())
        Dim logged = File.ReadAllText(log).Substring(before)
        Assert.Contains("There was an error in hgvb6. This may be due to a programming bug.", logged)
        Assert.Contains("IOException", logged)
    End Sub
End Class
