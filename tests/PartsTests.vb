Imports System.Drawing
Imports System.Xml
Imports hgvb6
Imports HtmlHelpContentTree

''' <summary>The rules that the jobs rest on, part by part.</summary>
Public Class PartsTests
    Private ReadOnly _dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "hgvb6-parts-" & Guid.NewGuid().ToString("N"))).FullName

    <Fact>
    Public Sub TextRules()
        Assert.Equal("Cafe_Form1", HelpGenUtils.NormalizeText(" Café Form-1 "))
        Assert.Equal("File & Exit", hgutils.Utils.ReplaceSingleAmpersand("&File && E&xit"))
        Assert.Equal("First Name OK Button", hgutils.Utils.SplitCamelCase("FirstName OKButton"))

        Dim original = "Café <&> ""Ω"""
        Dim sw As New StringWriter()
        Using w As New XmlTextWriter(sw)
            w.WriteStartElement("C")
            w.WriteAttributeString("Caption", hgutils.ProcessSpecialChars.ReplaceSpecialChars(original))
            w.WriteEndElement()
        End Using
        Dim doc As New XmlDocument()
        doc.LoadXml(HelpGenUtils.CorrectXml(sw.ToString()))
        Assert.Equal(original, doc.DocumentElement.GetAttribute("Caption"))
    End Sub

    <Fact>
    Public Sub PathRules()
        Dim project = Path.Combine(_dir, "Project1")
        Assert.Equal(Path.Combine("..", "Help", "forms.htm"), hgutils.Utils.GetRelativePath(Path.Combine(_dir, "Help", "forms.htm"), project))
        Assert.Equal(Path.Combine(_dir, "Forms", "frmAbout.frm"), hgutils.Utils.FullFilenameFromHref("..\Forms\frmAbout.frm", project))
    End Sub

    <Fact>
    Public Sub TidyParseMakesWholeDocument()
        Dim html = "<HTML>"
        hgutils.TidyParse.Parse(html, Nothing, hgaddin2.AppSettings.DefaultDocType, False)
        Assert.StartsWith("<!DOCTYPE", html)
        Dim doc As New HtmlAgilityPack.HtmlDocument()
        doc.LoadHtml(html)
        Assert.NotNull(doc.DocumentNode.SelectSingleNode("/html/head/title"))
        Assert.NotNull(doc.DocumentNode.SelectSingleNode("/html/body"))
    End Sub

    <Fact>
    Public Sub WindowsAreFoundAndCaptured()
        UI.Run(Sub()
                   Using f As New Form With {.Text = "Parent", .StartPosition = FormStartPosition.Manual, .Location = New Point(20, 20)}
                       Dim pane As New Panel With {.Text = "Form1 (Form)", .Dock = DockStyle.Fill}
                       Dim surface As New Panel With {.Text = "Caption", .BackColor = Color.Red, .Size = New Size(120, 80)}
                       pane.Controls.Add(surface)
                       f.Controls.AddRange(New Control() {New Label With {.Text = "Other"}, pane})
                       f.Show()
                       Application.DoEvents()
                       Threading.Thread.Sleep(300)
                       Application.DoEvents()
                       Assert.Equal(surface.Handle.ToInt32(), HelpGenUtils.GetWindowHwnd(f.Handle.ToInt32(), "FORM1 (form)"))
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
        File.WriteAllText(hhp, "[OPTIONS]" & vbCrLf & "INDEX FILE = Index.hhk" & vbCrLf & "[FILES]" & vbCrLf & "Contents file=c.hhc" & vbCrLf)
        Assert.Equal(Path.Combine(_dir, "Index.hhk"), hgaddin2.Utils.GetValueFromHHP(hhp, "Index file"))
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
        Dim items = HHKParser.ParseHHK(hhk, level)
        Assert.Equal(header, level)
        Dim copy = Path.Combine(_dir, "b.hhk")
        HtmlHelpContentTree.Utils.WriteIndexFile(copy, items, level)
        Dim level2 As String = Nothing
        Dim again = HHKParser.ParseHHK(copy, level2)
        Assert.Equal(level, level2)
        Assert.Equal({"Customer=frmMain.htm", "About=frmAbout.htm"}, again.Select(Function(i) i.Keyword & "=" & i.Local))
        Assert.Equal("First name=frmMain.htm#Label1", again(0).SubItems.Single().Keyword & "=" & again(0).SubItems.Single().Local)

        Dim page = Path.Combine(_dir, "frmMain.htm")
        Assert.Null(HtmlHelpContentTree.Utils.CreateIndexItem("Customer", page, _dir, again, False))
        Assert.Null(HtmlHelpContentTree.Utils.CreateIndexItem("", page, _dir, again, False))
        Assert.Equal("frmAbout.htm", HtmlHelpContentTree.Utils.CreateIndexItem("Customer", Path.Combine(_dir, "frmAbout.htm"), _dir, again, False).Local)
    End Sub
End Class
