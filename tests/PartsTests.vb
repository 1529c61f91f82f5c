Imports System.Drawing
Imports System.Xml
Imports hgvb6
Imports HtmlHelpContentTree

''' <summary>The rules that the jobs rest on, part by part.</summary>
Public Class PartsTests
    ''' <summary>
    ''' CreateDirectory returns a DirectoryInfo, and FullName gives its absolute path. There is a
    ''' new folder for each test instance.
    ''' </summary>
    Private ReadOnly _dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "hgvb6-parts-" & Guid.NewGuid().ToString("N"))).FullName

    <Fact>
    Public Sub TextRules()
        ' Trimming, dropping the accent and turning the space and hyphen into underscores gives
        ' "Cafe_Form1".
        Assert.Equal("Cafe_Form1", HelpGenUtils.NormalizeText(" Café Form-1 "))
        ' A single ampersand is removed and a doubled one becomes one, so "&File && E&xit" reads
        ' "File & Exit".
        Assert.Equal("File & Exit", hgutils.Utils.ReplaceSingleAmpersand("&File && E&xit"))
        ' Words split where lower case meets upper case, and before the last capital of a run of
        ' capitals, so "OKButton" becomes "OK Button".
        Assert.Equal("First Name OK Button", hgutils.Utils.SplitCamelCase("FirstName OKButton"))

        ' The sample holds XML-special characters, a quote and non-ASCII letters. It must come
        ' back unchanged after ReplaceSpecialChars, the XmlTextWriter escaping and CorrectXml
        ' together.
        Dim original = "Café <&> ""Ω"""
        Dim sw As New StringWriter()
        Using w As New XmlTextWriter(sw)
            w.WriteStartElement("C")
            w.WriteAttributeString("Caption", hgutils.ProcessSpecialChars.ReplaceSpecialChars(original))
            w.WriteEndElement()
        End Using
        Dim doc As New XmlDocument()
        ' CorrectXml works on the written text before parsing. The two helpers have to undo each
        ' other exactly for the attribute to equal the original.
        doc.LoadXml(HelpGenUtils.CorrectXml(sw.ToString()))
        Assert.Equal(original, doc.DocumentElement.GetAttribute("Caption"))
    End Sub

    <Fact>
    Public Sub PathRules()
        Dim project = Path.Combine(_dir, "Project1")
        ' From _dir/Project1, the file _dir/Help/forms.htm is one folder up and then into Help,
        ' giving ../Help/forms.htm with the platform separator.
        Assert.Equal(Path.Combine("..", "Help", "forms.htm"), hgutils.Utils.GetRelativePath(Path.Combine(_dir, "Help", "forms.htm"), project))
        ' A VB-style href with backslashes is resolved against the project folder and comes back
        ' with the platform's separators.
        Assert.Equal(Path.Combine(_dir, "Forms", "frmAbout.frm"), hgutils.Utils.FullFilenameFromHref("..\Forms\frmAbout.frm", project))
    End Sub

    <Fact>
    Public Sub TidyParseMakesWholeDocument()
        Dim html = "<HTML>"
        ' html must be passed ByRef, because the assertion reads the same variable. Strings cannot
        ' be changed in place.
        hgutils.TidyParse.Parse(html, Nothing, hgaddin2.AppSettings.DefaultDocType, False)
        Assert.StartsWith("<!DOCTYPE", html)
        Dim doc As New HtmlAgilityPack.HtmlDocument()
        doc.LoadHtml(html)
        ' A lone <HTML> tag is expected to grow into a full document with head, title and body.
        Assert.NotNull(doc.DocumentNode.SelectSingleNode("/html/head/title"))
        Assert.NotNull(doc.DocumentNode.SelectSingleNode("/html/body"))
    End Sub

    <Fact>
    Public Sub WindowsAreFoundAndCaptured()
        UI.Run(Sub()
                   ' A manual position keeps the window on screen at a known place, which the
                   ' capture needs.
                   Using f As New Form With {.Text = "Parent", .StartPosition = FormStartPosition.Manual, .Location = New Point(20, 20)}
                       Dim pane As New Panel With {.Text = "Form1 (Form)", .Dock = DockStyle.Fill}
                       Dim surface As New Panel With {.Text = "Caption", .BackColor = Color.Red, .Size = New Size(120, 80)}
                       pane.Controls.Add(surface)
                       ' The "Other" label is a sibling that does not match. The search has to
                       ' pass it over and find the pane.
                       f.Controls.AddRange(New Control() {New Label With {.Text = "Other"}, pane})
                       f.Show()
                       ' Pumping messages, pausing 300 ms and pumping again lets the form and the
                       ' red panel paint before they are captured.
                       Application.DoEvents()
                       Threading.Thread.Sleep(300)
                       Application.DoEvents()
                       ' The caption is matched without regard to case, and the handle returned is
                       ' the matching window's first child. That is the same layout DesignerWindow
                       ' builds, where the first child is the form surface.
                       Assert.Equal(surface.Handle.ToInt32(), HelpGenUtils.GetWindowHwnd(f.Handle.ToInt32(), "FORM1 (form)"))
                       ' The capture is expected to cover only the surface's client area. So it is
                       ' 120 by 80, and the centre pixel (60,40) is red.
                       Using shot = CType(hgutils.ScreenshotHelper.CaptureWindowByHwnd(surface.Handle.ToInt32(), True), Bitmap)
                           Assert.Equal(New Size(120, 80), shot.Size)
                           Assert.Equal(Color.Red.ToArgb(), shot.GetPixel(60, 40).ToArgb())
                       End Using
                   End Using
               End Sub)
    End Sub

    <Fact>
    Public Sub HelpProjectValues()
        Dim hhp = Path.Combine(_dir, "p.hhp")
        ' The key is written in capitals with spaces around "=". The "Contents file" line sits
        ' under [FILES], not [OPTIONS].
        File.WriteAllText(hhp, "[OPTIONS]" & vbCrLf & "INDEX FILE = Index.hhk" & vbCrLf & "[FILES]" & vbCrLf & "Contents file=c.hhc" & vbCrLf)
        ' The lookup ignores case and the spaces around "=", and resolves the value against the
        ' .hhp file's folder.
        Assert.Equal(Path.Combine(_dir, "Index.hhk"), hgaddin2.Utils.GetValueFromHHP(hhp, "Index file"))
        ' A key found only outside [OPTIONS] gives an empty string, not the value.
        Assert.Equal("", hgaddin2.Utils.GetValueFromHHP(hhp, "Contents file"))
    End Sub

    <Fact>
    Public Sub IndexFileIsReadAndWrittenBack()
        Dim hhk = Path.Combine(_dir, "a.hhk")
        Dim header = "<!DOCTYPE HTML PUBLIC ""-//IETF//DTD HTML//EN"">" & vbCrLf & "<HTML><HEAD><!-- Sitemap 1.0 --></HEAD><BODY>" & vbCrLf
        File.WriteAllText(hhk, header & "<UL>" & vbCrLf &
            "<LI> <OBJECT type=""text/sitemap""><param name=""Name"" value=""Customer""><param name=""Local"" value=""frmMain.htm""></OBJECT>" & vbCrLf &
            "<UL><LI> <OBJECT type=""text/sitemap""><param name=""Name"" value=""First name""><param name=""Local"" value=""frmMain.htm#Label1""></OBJECT></UL>" & vbCrLf &
            "<LI> <OBJECT type=""text/sitemap""><param name=""Name"" value=""About""><param name=""Local"" value=""frmAbout.htm""></OBJECT>" & vbCrLf &
            "</UL></BODY></HTML>")
        Dim level As String = Nothing
        ' level is ByRef. It receives everything before the first <UL>, so writing the file back
        ' can restore the same header.
        Dim items = HHKParser.ParseHHK(hhk, level)
        Assert.Equal(header, level)
        Dim copy = Path.Combine(_dir, "b.hhk")
        HtmlHelpContentTree.Utils.WriteIndexFile(copy, items, level)
        Dim level2 As String = Nothing
        Dim again = HHKParser.ParseHHK(copy, level2)
        Assert.Equal(level, level2)
        ' Only two top-level items come back. The nested list becomes a sub-item of the item
        ' before it, Customer.
        Assert.Equal({"Customer=frmMain.htm", "About=frmAbout.htm"}, again.Select(Function(i) i.Keyword & "=" & i.Local))
        Assert.Equal("First name=frmMain.htm#Label1", again(0).SubItems.Single().Keyword & "=" & again(0).SubItems.Single().Local)

        Dim page = Path.Combine(_dir, "frmMain.htm")
        ' A keyword already pointing at the same page, or an empty keyword, gives Nothing, so no
        ' duplicate index entry is made.
        Assert.Null(HtmlHelpContentTree.Utils.CreateIndexItem("Customer", page, _dir, again, False))
        Assert.Null(HtmlHelpContentTree.Utils.CreateIndexItem("", page, _dir, again, False))
        ' The same keyword for another page gives a new item, with Local relative to the given
        ' folder.
        Assert.Equal("frmAbout.htm", HtmlHelpContentTree.Utils.CreateIndexItem("Customer", Path.Combine(_dir, "frmAbout.htm"), _dir, again, False).Local)
    End Sub
    <Fact>
    Public Sub FormDocumentComesBackAdjusted()
        Dim doc As New XmlDocument()
        doc.LoadXml("<VBForm Name='frmT' Text='Test' BorderStyle='0'>" &
            "<ToolBars><Toolbar Name='Toolbar1' Caption='Toolbar1' Location='0, 0' Size='300, 20' TabIndex='0'><Controls><Button Name='Toolbar1_0' Caption='Open' Description='Open it' Index='1' /></Controls></Toolbar></ToolBars>" &
            "<Menus><Menu Name='mnuFile' Caption='File'><MenuItems><Menu Name='mnuFileExit' Caption='Exit' /></MenuItems></Menu></Menus>" &
            "<Controls>" &
            "<TextBox Name='txtFirstName' Location='80, 30' Size='100, 20' TabIndex='2' />" &
            "<Label Name='Label1' Caption='First name:' Location='10, 30' Size='60, 20' TabIndex='1' />" &
            "<Label Name='Label2' Caption='Street' Location='200, 60' Size='60, 20' TabIndex='3' />" &
            "<TextBox Name='txtStreet' Location='200, 80' Size='100, 20' TabIndex='4' />" &
            "<Frame Name='Frame1' Caption='Gender' Location='10, 110' Size='150, 60' TabIndex='5'><Controls><OptionButton Name='optFemale' Location='10, 20' Size='80, 20' TabIndex='6' /></Controls></Frame>" &
            "<TabControl Name='SSTab1' Caption='General' OriginalClassName='SSTab' Location='170, 110' Size='120, 80' TabIndex='7'><Controls>" &
            "<Tab Name='SSTab1_0' Caption='General' Location='170, 110' Size='120, 80' TabPageTab='170,110,60,20' TabPageIndex='0'><Controls><CheckBox Name='chkNews' Caption='News' Location='5, 25' Size='80, 20' TabIndex='8' /></Controls></Tab>" &
            "</Controls></TabControl>" &
            "<CommandButton Name='cmdSaveAll' Location='90, 200' Size='70, 25' TabIndex='10' />" &
            "<CommandButton Name='cmdSaveAll' Caption='Save' Location='10, 200' Size='70, 25' TabIndex='9' />" &
            "</Controls>" &
            "<StatusBars><StatusBar Name='StatusBar1' Location='0, 230' Size='300, 20' TabIndex='11' /></StatusBars></VBForm>")
        ' RootFolder decides the folder that the PicFileName values below are made relative to.
        hgaddin2.AppSettings.RootFolder = _dir
        Dim form As New XmlForm(doc, Path.Combine(_dir, "images", "frmT.png"), Path.Combine(_dir, "frmT.htm"))
        Dim result = form.XmlDocument().DocumentElement
        Dim attr = Function(xpath As String, name As String) CType(result.SelectSingleNode(xpath), XmlElement).GetAttribute(name)
        ' The controls come out in TabIndex order whatever their order in the source. For example,
        ' the Save button with TabIndex 9 comes before the other cmdSaveAll with TabIndex 10.
        Assert.Equal({"Label1", "txtFirstName", "Label2", "txtStreet", "Frame1", "SSTab1", "cmdSaveAll", "cmdSaveAll"},
                     result.SelectNodes("Controls/*").Cast(Of XmlElement).Select(Function(e) e.GetAttribute("Name")))
        ' A text box without a caption takes the caption of the label before it, without the
        ' colon. A button without a caption gets one made from its name, giving "Save All".
        Assert.Equal({"First name", "First name", "Street", "Street", "Gender", "General", "Save", "Save All"},
                     result.SelectNodes("Controls/*").Cast(Of XmlElement).Select(Function(e) e.GetAttribute("Caption")))
        Assert.Equal("Female", attr("Controls/Frame/Controls/OptionButton", "Caption"))
        Assert.Equal("Label1", attr("Controls/TextBox", "Bookmark"))
        ' The two buttons share a name, so the first one in output order gets a numbered bookmark,
        ' "cmdSaveAll1".
        Assert.Equal("cmdSaveAll1", attr("Controls/CommandButton", "BookmarkName"))
        ' The menu bar moves every hotspot of the form down by its height; nested ones are relative to their picture.
        Assert.Equal("10,49,70,69", attr("Controls/Label", "HotSpot"))
        ' The check box is at 5,25 and 80 by 20, which gives 5,25,85,45, with no menu bar shift.
        Assert.Equal("5,25,85,45", attr("Controls/TabControl/Controls/Tab/Controls/CheckBox", "HotSpot"))
        For Each picture In {"Controls/Frame", "Controls/TabControl/Controls/Tab", "ToolBars/Toolbar", "StatusBars/StatusBar"}
            ' Frames, tab pages, toolbars and status bars each get their own picture,
            ' images/Name.png, relative to RootFolder.
            Assert.Equal(Path.Combine("images", attr(picture, "Name") & ".png"), attr(picture, "PicFileName"))
        Next
        Assert.Equal("Exit", attr("Menus/Menu[@Name='mnuFile']/MenuItems/Menu", "Caption"))
        Assert.Equal("Open it", attr("ToolBars/Toolbar/Controls/Button", "Description"))

        ' A Form element, from a file or a string, is read as a VBForm is; a child that cannot be read fails its parent.
        Dim xmlFile = Path.Combine(_dir, "form.xml")
        File.WriteAllText(xmlFile, "<MyXaml><Form Name='frmF' Text='F'><Controls><Label Name='Label1' Caption='One' /></Controls></Form></MyXaml>")
        Dim loaded As New XmlForm(), fromString As New XmlForm()
        ' Load reads from a path and LoadXml from text. Both must find the Form element inside the
        ' MyXaml root.
        loaded.Load(xmlFile)
        fromString.LoadXml(File.ReadAllText(xmlFile))
        For Each f In {loaded, fromString}
            Assert.Equal("frmF", f.Name)
            Assert.Equal(1, f.Controls.Count)
        Next
        Dim frame As New XmlControl()
        frame.Init(1, Nothing)
        ' Parse returns 0 for success, so a non-zero result means Frame1 failed to load.
        Assert.NotEqual(0, frame.Parse("<Frame Name='Frame1'><Controls><!-- moved --><Label Name='Label2' /></Controls></Frame>"))
    End Sub
End Class
