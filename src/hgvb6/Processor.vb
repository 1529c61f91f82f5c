' Generates help topic pages for the forms, user controls and user documents of the VB6 projects
' open in the IDE. Start hides the visible IDE windows, runs ParseProjects, restores the windows,
' reports the result and releases the COM objects. ParseProjects first finds components by reading
' each .vbp file and then each component file, and only then processes each one. For each
' component, ProcessComponent builds an XML description through VB6FormProcessor, screenshots the
' form and its controls, and turns the XML into an HTML page with an XSLT file. When a help
' project file exists, later steps use _xmlForms to assign help context ids, write alias and map
' files, build forms.htm and its contents entry, and update the index.
Imports hgaddin2
Imports hgutils
Imports VBIDE
Imports System.Text
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Xml
Imports System.Xml.Xsl
Imports System.Web
Imports System.Runtime.CompilerServices
Imports ExceptionManager
Imports HtmlAgilityPack
Imports System.Text.RegularExpressions
Imports System.Reflection
Imports HtmlHelpContentTree
Imports System.Drawing

Namespace hgvb6
''' <summary>
''' Holds the state of one generation run. At the end of Start its lists are set to Nothing, so each
''' run needs a new instance.
''' </summary>
Public Class Processor
    Private _processedProjects As New List(Of VBIDE.VBProject)
    ''' <summary>
    ''' Filled by ParseComponentFile with one item for each component file that has a matching Begin
    ''' header. VB names are case-insensitive, so _supportedProjectItems elsewhere in this class is
    ''' this property's backing field.
    ''' </summary>
    Friend Property SupportedProjectItems As New List(Of SupportedProjectItem)
    ''' <summary>
    ''' Holds one entry for each processed component, in processing order. The help id, forms.htm,
    ''' alias/map and index steps all iterate this list.
    ''' </summary>
    Private _xmlForms As New List(Of XmlForm)
    ''' <summary>
    ''' Holds the IDE windows that were visible when Start began. ProcessComponent and
    ''' AssignHelpContextIds check it to choose between hiding and closing a designer window, so it
    ''' must be filled before ParseProjects runs.
    ''' </summary>
    Private mWindows As New List(Of VBIDE.Window)
    ''' <summary>
    ''' Once the user answers Yes, this stays True, and the read-only check is skipped for every
    ''' later project in the run.
    ''' </summary>
    Private mIsProcessAllowedUnderSourceControl As Boolean = False
    ''' <summary>
    ''' Holds the distinct positive help context ids already used by forms and controls.
    ''' AssignHelpContextIds numbers new ids above the largest one.
    ''' </summary>
    Private _helpContextIds As New List(Of Integer)

    ''' <summary>
    ''' Each visible window is recorded and hidden before processing and shown again afterwards.
    ''' DoEvents lets the IDE carry out each change before the next step.
    ''' </summary>
    Friend Sub Start(ByVal applicationObject As VBIDE.VBE)
        For Each w As VBIDE.Window In applicationObject.Windows
            If (w.Visible) Then
                mWindows.Add(w)
                w.Visible = False
                Application.DoEvents()
            End If
        Next

        ParseProjects(applicationObject)
        Application.DoEvents()

        For Each w As VBIDE.Window In mWindows
            ' A window may refuse to be shown again. The error is ignored so the remaining windows
            ' are still restored.
            Try
                w.Visible = True
            Catch ex As Exception

            End Try
        Next
        Application.DoEvents()

        mWindows.Clear()
        mWindows = Nothing

        ' A count of zero covers every run that produced nothing: the user stopped at the source
        ' control question, an error was reported in ParseProjects, or no component was found.
        If _xmlForms.Count > 0 Then
            Dim editorOpened As Boolean = False
            Dim message = "Help topic pages and screenshots are created for the " & _xmlForms.Count.ToString() & " forms"
            message &= vbCrLf & vbCrLf
            message &= "The pages contain design time images. You can replace these by run time images using the Help Capture tool"
            MessageBox.Show(message, "Process completed")

            ' With a help project, the index is refreshed and the project folders are listed in
            ' CopyHelpFileTo.txt. The editor opens the project if its executable exists; otherwise
            ' the root folder is opened.
            If File.Exists(AppSettings.HelpProjectFile) Then
                UpdateIndexFile()
                CopyHelpFileTo()

                Dim path = hgaddin2.Utils.HelpEditorPath()
                If File.Exists(path) Then
                    hgaddin2.Utils.OpenHelpEditor(AppSettings.HelpProjectFile)
                    editorOpened = True
                End If
            End If
            If Not editorOpened Then hgaddin2.Utils.OpenFolder(AppSettings.RootFolder)
        Else
            MessageBox.Show("Help topic pages are not created", "Process fail")
        End If

        For Each _xmlForm In _xmlForms
            ' Each release is wrapped separately so that one failure does not prevent the
            ' remaining objects from being released.
            Try
                Marshal.ReleaseComObject(_xmlForm.ProjectItem.Component)
            Catch ex As Exception

            End Try
        Next
        For Each item In _supportedProjectItems
            Try
                Marshal.ReleaseComObject(item.Component)
            Catch ex As Exception

            End Try
        Next

        For Each p In _processedProjects
            Try
                Marshal.ReleaseComObject(p)
            Catch ex As Exception

            End Try
        Next

        ' The lists are cleared and set to Nothing before GC.Collect, so the wrappers they
        ' referenced can be collected now rather than later.
        _xmlForms.Clear()
        _xmlForms = Nothing
        _supportedProjectItems.Clear()
        _supportedProjectItems = Nothing
        _processedProjects.Clear()
        _processedProjects = Nothing
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Components from all projects are collected before any is processed. If the user declines at
    ''' the source control prompt, Exit Sub returns before processing, so components found in
    ''' earlier projects are skipped too.
    ''' </summary>
    Private Sub ParseProjects(ByVal applicationObject As VBIDE.VBE)
        Try
            For Each project As VBProject In applicationObject.VBProjects
                ' The check runs for each project until the user agrees once. It stops the run
                ' only when a project has read-only files and the user answered No.
                If Not mIsProcessAllowedUnderSourceControl AndAlso StopProcessBecauseIsItemCheckedOut(applicationObject, project) Then
                    Exit Sub
                End If

                ParseProjectFile(project)
            Next

            For Each item In _supportedProjectItems
                ProcessComponent(item)
            Next

            ' The help-project steps run only when the .hhp file exists. Help context ids are
            ' handled only when AddHelpProvider is also set.
            If File.Exists(AppSettings.HelpProjectFile) Then
                If AppSettings.AddHelpProvider Then
                    ' AssignHelpContextIds must come first, because ProcessHelpContextIds writes
                    ' the ids it assigns into the map file.
                    AssignHelpContextIds()
                    ProcessHelpContextIds()

                    ' Each open project gets HelpFile set to the file name of HelpProvider,
                    ' without its folder, and is saved over its own file. An error on one project
                    ' is ignored and the loop continues.
                    For Each vbProj As VBProject In Connect.ApplicationObject.VBProjects
                        Try
                            vbProj.HelpFile = Path.GetFileName(AppSettings.HelpProvider)
                            vbProj.SaveAs(vbProj.FileName)
                            vbProj.IsDirty = False
                        Catch ex As Exception

                        End Try
                    Next
                End If

                ' Writes forms.htm and the contents entry, then the index, then help.htm. Start
                ' updates the index a second time after this.
                CreateFormsFile()
                UpdateIndexFile()
                CopyHelpFile()
            End If
        Catch ex As Exception
            ' An exception stops the remaining steps. Forms already processed stay in _xmlForms,
            ' so Start still reports them and opens the output.
            ReportError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' One base name from HelpGenUtils.ComponentFileName names all three outputs. A base such as
    ''' frmMain gives frmMain.png in PictureFolder, frmMain.htm in RootFolder and frmMain.xml in
    ''' XmlFolder.
    ''' </summary>
    Private Sub ProcessComponent(ByRef item As SupportedProjectItem)
        Dim name = HelpGenUtils.ComponentFileName(item)
        Dim picFullPath = Path.Combine(AppSettings.PictureFolder, name & ".png")
        Dim htmlFullPath = Path.Combine(AppSettings.RootFolder, name & ".htm")
        Dim xmlFullpath = Path.Combine(AppSettings.XmlFolder, name & ".xml")

        Dim op As New VB6FormProcessor(item)
        Dim xmlDoc = CreateXMLDocumentForComponent(op)
        Dim xmlForm = New XmlForm(xmlDoc, picFullPath, htmlFullPath)
        xmlForm.ProjectItem = item
        ' The component's ids are recorded here, while every component is processed, so that
        ' AssignHelpContextIds later knows every id already in use.
        ExtractHelpContextIds(xmlForm)
        _xmlForms.Add(xmlForm)

        ' The document is read back from xmlForm, and that is the document saved to disk and
        ' transformed into HTML.
        xmlDoc = xmlForm.XmlDocument()
        TakeFormScreenshot(op, xmlForm)
        Application.DoEvents()

        ' A designer window that was visible at Start is only hidden, so Start can show it again.
        ' Any other designer window is closed.
        If mWindows.Contains(item.Component.DesignerWindow()) Then
            item.Component.DesignerWindow().Visible = False
        Else
            item.Component.DesignerWindow().Close()
        End If

        xmlDoc.Save(xmlFullpath)

        ' Without the XSLT file the XML is still saved but no HTML page is written, and the
        ' message appears once for each component.
        If File.Exists(AppSettings.Forms2htmlFile) Then
            ' Only the root element's OuterXml is passed to the transform, so the XML declaration
            ' is left out of its input.
            Dim html As String = XmlTransform(xmlDoc.DocumentElement.OuterXml, AppSettings.Forms2htmlFile, New XsltArgumentList())

            If (AppSettings.AddJavaScript) Then
                AddScriptToHtml(html)
            End If

            ' The page goes through TidyParse with the configured doc type and XHTML choice before
            ' SaveHtmlContent adds the charset meta tag.
            TidyParse.Parse(html, Nothing, AppSettings.DefaultDocType, AppSettings.DefaultUseXhtml)
            SaveHtmlContent(html, htmlFullPath)
        Else
            MessageBox.Show("File " & AppSettings.Forms2htmlFile & " not found")
        End If

        ' Errors while releasing are ignored, so one component cannot stop the loop in
        ' ParseProjects.
        Try
            Marshal.ReleaseComObject(op.FormActual)
            ' AssignHelpContextIds still uses the component when it runs; Start releases it then.
            If Not (File.Exists(AppSettings.HelpProjectFile) AndAlso AppSettings.AddHelpProvider) Then Marshal.ReleaseComObject(op.ProjectItem.Component)
        Catch ex As Exception

        End Try

        op = Nothing
    End Sub

    ''' <summary>
    ''' Appends a UTF-8 Content-Type meta tag to the head and saves in UTF-8, so the declared
    ''' encoding and the actual encoding agree. The page must contain a head element, because the
    ''' tag is appended to it.
    ''' </summary>
    Private Sub SaveHtmlContent(ByVal htmlContent As String, ByVal htmlFile As String)
        Dim htmlDoc As New HtmlDocument
        htmlDoc.LoadHtml(htmlContent)
        Dim head = htmlDoc.DocumentNode.SelectSingleNode("//head")
        Dim node = htmlDoc.CreateElement("meta")
        node.Attributes.Append("content", "text/html; charset=utf-8")
        node.Attributes.Append("http-equiv", "Content-Type")
        head.AppendChild(node)
        htmlDoc.Save(htmlFile, Encoding.UTF8)
    End Sub

    ''' <summary>
    ''' Captures the whole form to PicFullPath, creating its folder if needed, then walks the
    ''' controls, toolbars and status bars recursively. An error is reported and ends the remaining
    ''' screenshots for this form only.
    ''' </summary>
    Private Sub TakeFormScreenshot(ByVal formProcessor As VB6FormProcessor, ByVal xmlForm As XmlForm)
        Try
            Dim picFullPath As String = xmlForm.PicFullPath
            Dim image As Image
            Dim hwnd As Integer = formProcessor.GetComponentHwnd(formProcessor.ProjectItem.Component, formProcessor.FormActual)
            ' The window handle from GetComponentHwnd is also the window that every control
            ' picture is cut from.
            image = ScreenshotHelper.CaptureWindowByHwnd(hwnd, False)

            Dim di As New DirectoryInfo(Path.GetDirectoryName(picFullPath))
            If Not di.Exists() Then
                di.Create()
            End If

            image.Save(picFullPath, ImageFormat.Png)

            For Each control As XmlControl In xmlForm.Controls
                TakeFormControlScreenshot(formProcessor, xmlForm, control)
            Next
            For Each toolBar As XmlControl In xmlForm.ToolBars
                TakeFormControlScreenshot(formProcessor, xmlForm, toolBar)
            Next
            For Each statusBar As XmlControl In xmlForm.StatusBars
                TakeFormControlScreenshot(formProcessor, xmlForm, statusBar)
            Next
        Catch ex As Exception
            ReportError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' For a TabControl, the live control object is resolved first so that its pages can be brought
    ''' to the front. A control with an empty PicFullPath gets no picture, but its children are
    ''' still visited.
    ''' </summary>
    Private Sub TakeFormControlScreenshot(ByVal formProcessor As VB6FormProcessor, ByVal xmlForm As XmlForm, ByVal xmlControl As XmlControl)
        Dim tabControl As Object = Nothing
        Try
            If xmlControl.ControlType = "TabControl" Then
                Dim path = GetControlFullPath(xmlControl)
                tabControl = GetControlFromFullPath(path, formProcessor.FormActual)
            End If

            If (Len(xmlControl.PicFullPath) > 0) Then
                Dim picturePath = xmlControl.PicFullPath
                With xmlControl
                    ' The picture is cut from the form window at the control's Left, Top, Width
                    ' and Height, so the control's area must be showing in the form window when
                    ' this runs. A nested control's Left and Top are within its container, so the
                    ' containers' are added; a tab page already holds its tab control's.
                    Dim left = .Left, top = .Top, container As XmlControl = xmlControl
                    ' For a text box at 10,20 inside a frame at 100,50 placed on the form, the
                    ' loop adds the frame's offset once and stops, so the cut starts at 110,70.
                    While Not container.ParentObjectIsForm
                        container = container.Parent
                        If container.ControlType <> "TabControl" Then left += container.Left : top += container.Top
                    End While
                    Dim image = ScreenshotHelper.CaptureWindow(formProcessor.GetComponentHwnd(formProcessor.ProjectItem.Component, formProcessor.FormActual), True, left, top, .Width, .Height)
                    image.Save(picturePath, ImageFormat.Png)
                End With
            End If
        Catch ex As Exception
            ReportError(ex)
        End Try

        ' Only children whose type starts with "Tab" are treated as pages, and other children of a
        ' tab control are not captured at all. Setting Tab to the running index brings each page
        ' to the front before its subtree is shot, so the third page gets Tab = 2. DoEvents lets
        ' the control repaint.
        If tabControl IsNot Nothing Then
            Dim i As Integer = 0
            For Each child As XmlControl In xmlControl.Controls
                Try
                    If child.ControlType.StartsWith("Tab") Then
                        tabControl.Tab = i
                        i += 1
                        Application.DoEvents()
                        TakeFormControlScreenshot(formProcessor, xmlForm, child)
                        Application.DoEvents()
                    End If
                Catch ex As Exception

                End Try
            Next
        Else
            ' A control that is not a tab control has its children captured in their list order.
            For Each control As XmlControl In xmlControl.Controls
                TakeFormControlScreenshot(formProcessor, xmlForm, control)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Builds a dot-separated path from the form down to the control. For example, tab control
    ''' SSTab1 on form frmMain of type Form gives "Form.frmMain.TabControl.SSTab1". A TabPage with
    ''' an index adds a ".[n]" part after its name.
    ''' </summary>
    Private Function GetControlFullPath(ByVal rctl As XmlControl) As String
        Dim controlPath As String = rctl.ControlType & "." & rctl.Name

        If rctl.ClassName = "TabPage" AndAlso rctl.TabPageIndex > -1 Then
            controlPath &= ".[" & rctl.TabPageIndex & "]"
        End If

        ' Recursion climbs through the parent controls until it reaches the form, so outer names
        ' end up first in the path.
        If rctl.ParentObjectIsForm = False Then
            Dim parentControl As XmlControl = rctl.Parent
            controlPath = GetControlFullPath(parentControl) & "." & controlPath
        Else
            Dim parentForm As XmlForm = rctl.Parent
            controlPath = parentForm.Type & "." & parentForm.Name & "." & controlPath
        End If

        Return controlPath
    End Function

    ''' <summary>
    ''' Writes the root element, named by ObjectTypeName, with its attributes, then each control
    ''' fragment at depth 0 inside Controls, then the menu. The result is written to a UTF-8
    ''' MemoryStream and loaded back after CorrectXml. If writing fails the result is Nothing; if
    ''' loading fails it is the new, empty document.
    ''' </summary>
    Private Function CreateXMLDocumentForComponent(ByVal objectProcessor As VB6FormProcessor) As XmlDocument
        Dim xmlDocument As XmlDocument = Nothing

        Try
            Dim controlsCollection As ControlsCollection = New ControlsCollection
            Dim memoryStream = New MemoryStream
            Dim xmlWriter = New XmlTextWriter(memoryStream, Encoding.UTF8)
            Dim propertyValue As String = String.Empty

            With xmlWriter
                .Formatting = Formatting.Indented
                .Indentation = 2
                .WriteStartDocument()
                .WriteStartElement(objectProcessor.ObjectTypeName(objectProcessor.FormActual))
                .WriteAttributeString("Name", ProcessSpecialChars.ReplaceSpecialChars(objectProcessor.ProjectItem.Name()))
                ' Text and Caption both carry the component caption read from its file.
                .WriteAttributeString("Text", ProcessSpecialChars.ReplaceSpecialChars(objectProcessor.ProjectItem.Caption))
                .WriteAttributeString("Caption", ProcessSpecialChars.ReplaceSpecialChars(objectProcessor.ProjectItem.Caption))

                ' Each optional attribute is written only when the processor returns non-empty
                ' text for it.
                propertyValue = objectProcessor.WindowSize()
                If propertyValue.Length > 0 Then .WriteAttributeString("WindowSize", propertyValue)
                propertyValue = objectProcessor.BorderStyle(Nothing).ToString()
                If propertyValue.Length > 0 Then .WriteAttributeString("BorderStyle", propertyValue)
                propertyValue = objectProcessor.FormClientAreaOffset()
                If propertyValue.Length > 0 Then .WriteAttributeString("ClientAreaOffset", propertyValue)
                propertyValue = objectProcessor.ObjectTypeName(objectProcessor.FormActual)
                If propertyValue.Length > 0 Then .WriteAttributeString("OriginalClassName", propertyValue)
                .WriteAttributeString("SourceProjectType", "VB6")
                .WriteAttributeString("SourceProjectName", objectProcessor.ProjectItem.Project.Name)

                propertyValue = objectProcessor.GetComponentHelpContextId(objectProcessor.ProjectItem.Component, objectProcessor.FormActual).ToString()
                If propertyValue.Length > 0 Then .WriteAttributeString("HelpContextId", propertyValue)
                propertyValue = objectProcessor.GetComponentHwnd(objectProcessor.ProjectItem.Component, objectProcessor.FormActual).ToString()
                If propertyValue.Length > 0 Then .WriteAttributeString("HWND", propertyValue)
                .WriteStartElement("Controls")

                ' The collection created above is replaced here by the one the processor returns.
                controlsCollection = objectProcessor.ComponentControlsCollectionGet()
                For Each ctl In controlsCollection.Items
                    objectProcessor.CreateXMLFragmentForControl(xmlWriter, 0, objectProcessor.FormActual, ctl)
                Next

                .WriteEndElement()
                objectProcessor.ProcessMenu(objectProcessor.FormActual, xmlWriter)
                .WriteEndElement()

                .WriteEndDocument()
                .Flush()
            End With

            ' The writer leaves the stream at its end, so it must be rewound before reading. The
            ' UTF-8 reader consumes the byte-order mark the writer emitted, so LoadXml gets text
            ' that starts at the declaration.
            memoryStream.Position = 0
            xmlDocument = New XmlDocument
            Using reader As New StreamReader(memoryStream, Encoding.UTF8)
                Dim xml = reader.ReadToEnd
                xml = HelpGenUtils.CorrectXml(xml)

                If (String.IsNullOrEmpty(xml) = False) Then
                    xmlDocument.LoadXml(xml)
                End If
            End Using
        Catch ex As Exception
            ReportError(ex)
        End Try

        Return xmlDocument
    End Function

    ''' <summary>
    ''' Reads the .vbp file in the system default code page and keeps only Form=, UserControl= and
    ''' UserDocument= entries. A project whose file does not exist, for example one never saved, is
    ''' skipped.
    ''' </summary>
    Private Sub ParseProjectFile(ByVal project As VBProject)
        Dim filename = project.FileName

        If Not File.Exists(filename) Then Exit Sub

        Using reader = New StreamReader(filename, Encoding.Default)
            While Not reader.EndOfStream
                Dim line = reader.ReadLine()
                Dim componentFilename = String.Empty
                Dim componentKind As SupportedProjectItem.ComponentKind = SupportedProjectItem.ComponentKind.Undefined

                line = line.Trim()
                If line.StartsWith("Form=") Then
                    ' The substring starts skip the key text: 5 characters for "Form=", 12 for
                    ' "UserControl=" and 13 for "UserDocument=".
                    componentFilename = line.Substring(5)
                    componentKind = SupportedProjectItem.ComponentKind.Form
                ElseIf line.StartsWith("UserControl=") Then
                    componentFilename = line.Substring(12)
                    componentKind = SupportedProjectItem.ComponentKind.UserControl
                ElseIf line.StartsWith("UserDocument=") Then
                    componentFilename = line.Substring(13)
                    componentKind = SupportedProjectItem.ComponentKind.UserDocument
                End If
                If componentFilename.Length > 0 Then
                    ' A path starting with ".." is resolved against the project folder. A UNC path
                    ' or one containing ':' is used as it stands. Anything else is joined to the
                    ' project folder, so "Form=frmMain.frm" in C:\App\app.vbp becomes
                    ' C:\App\frmMain.frm.
                    If componentFilename.StartsWith("..") Then
                        componentFilename = hgutils.Utils.FullFilenameFromHref(componentFilename, Path.GetDirectoryName(filename))
                    ElseIf Not componentFilename.StartsWith("\\") And Not componentFilename.Contains(":") Then
                        componentFilename = Path.Combine(Path.GetDirectoryName(filename), componentFilename)
                    End If

                    ParseComponentFile(componentFilename, componentKind, project)
                End If
            End While
        End Using
    End Sub

    ''' <summary>
    ''' Finds the header for the component kind; the name is the text after the header and one
    ''' space. It then takes the first Caption line before any nested Begin or End. From "Begin
    ''' VB.Form frmMain" and Caption = "Main Window", the name is frmMain and the caption is Main
    ''' Window. Without a Caption, the caption equals the name.
    ''' </summary>
    Private Sub ParseComponentFile(ByVal componentFilename As String, ByVal componentKind As SupportedProjectItem.ComponentKind, ByVal project As VBProject)
        If Not File.Exists(componentFilename) Then Exit Sub
        Dim componentName As String = String.Empty
        Dim componentCaption As String = String.Empty
        Dim searchString = String.Empty

        Select Case componentKind
            Case SupportedProjectItem.ComponentKind.Form
                searchString = "Begin VB.Form"
            Case SupportedProjectItem.ComponentKind.UserControl
                searchString = "Begin VB.UserControl"
            Case SupportedProjectItem.ComponentKind.UserDocument
                searchString = "Begin VB.UserDocument"
        End Select

        Using reader = New StreamReader(componentFilename, Encoding.Default)
            Dim startReadingProperties As Boolean = False

            While Not reader.EndOfStream
                Dim line = reader.ReadLine().Trim()
                If startReadingProperties = False Then
                    If line.StartsWith(searchString) Then
                        startReadingProperties = True
                        componentName = line.Substring(searchString.Length + 1).Trim()
                        componentCaption = componentName
                    End If

                Else
                    If line.StartsWith("Caption") Then
                        ' The caption is the text between the first pair of double quotes on the
                        ' line.
                        componentCaption = Regex.Match(line, """(.*?)""").Value.Trim(""""c)
                        Exit While
                    ElseIf line.StartsWith("Begin") Or line.StartsWith("End") Then
                        Exit While
                    End If
                End If

            End While
        End Using

        ' A file without the expected header yields no item. The IDE component is looked up by the
        ' name read from the file.
        If (componentName.Length > 0) Then
            Dim item As SupportedProjectItem = New SupportedProjectItem
            With item
                .Name = componentName
                .Caption = componentCaption
                .Project = project
                .Kind = componentKind
                .FileName = componentFilename
                .Component = project.VBComponents.Item(componentName)
            End With

            _supportedProjectItems.Add(item)
        End If
    End Sub

    ''' <summary>
    ''' Loads the XSLT with script and the document() function enabled, transforms the input string,
    ''' and HTML-decodes the result. Markup that the stylesheet escaped, such as &amp;lt;, becomes
    ''' real characters. The stylesheet is loaded again on every call, once per component.
    ''' </summary>
    Private Function XmlTransform(ByVal xmlInput As String, ByVal xslFile As String, Optional ByVal arguments As XsltArgumentList = Nothing) As String
        Dim stringReader As TextReader = New StringReader(xmlInput)
        Dim xmlReader As XmlTextReader = New XmlTextReader(stringReader)
        Dim sb As StringBuilder = New StringBuilder
        Dim stringWriter As TextWriter = New StringWriter(sb)
        Dim xmlWriter As XmlTextWriter = New XmlTextWriter(stringWriter)
        Dim xslt As XslCompiledTransform = New XslCompiledTransform
        Dim settings = New XsltSettings

        If (arguments Is Nothing) Then
            arguments = New XsltArgumentList
        End If

        settings.EnableScript = True
        settings.EnableDocumentFunction = True
        xslt.Load(xslFile, settings, Nothing)
        xslt.Transform(xmlReader, arguments, xmlWriter)

        Return HttpUtility.HtmlDecode(sb.ToString())
    End Function

    ''' <summary>
    ''' Starts from "&lt;HTML&gt;" passed through TidyParse and then looks up the head element,
    ''' which must exist because the meta tag is appended to it. The title element is reused or
    ''' created, and is set only for a non-empty title.
    ''' </summary>
    Private Function CreateHtmlDocument(Optional ByVal title As String = "", Optional ByVal charset As String = "utf-8") As HtmlDocument
        Dim result = New HtmlDocument
        Dim content As String = "<HTML>"
        TidyParse.Parse(content, Nothing, AppSettings.DefaultDocType, AppSettings.DefaultUseXhtml)
        result.LoadHtml(content)
        Dim node As HtmlNode
        Dim head As HtmlNode = result.DocumentNode.SelectSingleNode("//head")

        If title.Length > 0 Then
            node = result.DocumentNode.SelectSingleNode("//title")
            If node Is Nothing Then
                node = result.CreateElement("title")
                head.AppendChild(node)
            End If
            node.InnerHtml = title
        End If

        node = result.CreateElement("meta")
        node.Attributes.Append("content", "text/html; charset=" & charset)
        node.Attributes.Append("http-equiv", "Content-Type")
        head.AppendChild(node)

        Dim body As HtmlNode = result.CreateElement("body")
        result.DocumentNode.AppendChild(body)

        Return result
    End Function

    ''' <summary>
    ''' Returns early when forms.htm already exists, so the contents file is updated only on the run
    ''' that creates forms.htm. A single loop builds two things: the HTML list of links to each
    ''' page, and a contents tree with a Forms entry holding one LI per form.
    ''' </summary>
    Private Sub CreateFormsFile()
        Dim filename = Path.Combine(AppSettings.RootFolder, "forms.htm")
        If File.Exists(filename) Then Return

        If (_xmlForms.Count = 0) Then Return

        Dim doc = CreateHtmlDocument("Forms", "utf-8")
        Dim body = doc.DocumentNode.SelectSingleNode("//body")
        Dim ul = doc.CreateElement("ul")

        Dim sb = New StringBuilder()
        Dim sw = New StringWriter(sb)
        Dim xw = New XmlTextWriter(sw)

        xw.Formatting = Formatting.Indented
        xw.Indentation = 4
        xw.WriteStartElement("LI")
        WriteNodeHHC("Forms", "forms.htm", xw)
        xw.WriteStartElement("UL")

        For Each form In _xmlForms
            Dim li = doc.CreateElement("li")
            Dim a = doc.CreateElement("a")

            ' Links use only the page's file name, which assumes forms.htm sits in RootFolder
            ' beside the pages.
            Dim href = doc.CreateAttribute("href", Path.GetFileName(form.HtmlFullPath))
            a.Attributes.Append(href)

            Dim b = doc.CreateElement("b")
            b.InnerHtml = form.Caption
            a.AppendChild(b)
            li.AppendChild(a)
            ul.AppendChild(li)

            xw.WriteStartElement("LI")
            WriteNodeHHC(form.Caption, Path.GetFileName(form.HtmlFullPath), xw)
            xw.WriteEndElement()
        Next

        xw.WriteEndElement()
        xw.WriteEndElement()
        ' The writer output is reshaped into contents-file form and merged into the project's
        ' contents file before forms.htm itself is saved.
        CorrectContentFile(CorrectContentNode(sb.ToString()))
        body.AppendChild(ul)
        ' The serialized page is tidied, reloaded and saved in UTF-8.
        Dim s = doc.DocumentNode.WriteContentTo()
        TidyParse.Parse(s, Nothing, AppSettings.DefaultDocType, AppSettings.DefaultUseXhtml)
        doc.LoadHtml(s)
        doc.Save(filename, Encoding.UTF8)
    End Sub

    ''' <summary>
    ''' Writes one sitemap OBJECT holding a Name param and a Local param, which is the entry form
    ''' used in HTML Help contents files.
    ''' </summary>
    Private Sub WriteNodeHHC(ByVal name As String, ByVal local As String, ByVal xmlWriter As XmlTextWriter)
        xmlWriter.WriteStartElement("OBJECT")
        xmlWriter.WriteAttributeString("type", "text/sitemap")
        xmlWriter.WriteStartElement("param")
        xmlWriter.WriteAttributeString("name", "Name")
        xmlWriter.WriteAttributeString("value", name)
        xmlWriter.WriteEndElement()
        xmlWriter.WriteStartElement("param")
        xmlWriter.WriteAttributeString("name", "Local")
        xmlWriter.WriteAttributeString("value", local)
        xmlWriter.WriteEndElement()
        xmlWriter.WriteEndElement()
    End Sub

    ''' <summary>
    ''' The indented writer output puts &lt;LI&gt; and &lt;OBJECT&gt; on separate lines and closes
    ''' every element. The first replacement joins them as "&lt;LI&gt; &lt;OBJECT". The next two
    ''' drop lines holding &lt;/LI&gt; or an empty &lt;UL /&gt;. " /&gt;" becomes "&gt;" so the
    ''' param tags are left open. The last step removes the final &lt;/LI&gt;, which has no line
    ''' break after it.
    ''' </summary>
    Private Function CorrectContentNode(ByVal contentTree As String) As String
        contentTree = Regex.Replace(contentTree, "<LI>\r\n.*?<OBJECT", "<LI> <OBJECT", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
        contentTree = Regex.Replace(contentTree, "\r\n.*?</LI>\r\n", vbCrLf, RegexOptions.IgnoreCase Or RegexOptions.Multiline)
        contentTree = Regex.Replace(contentTree, "\r\n.*?<UL />\r\n", vbCrLf, RegexOptions.IgnoreCase Or RegexOptions.Multiline)
        contentTree = contentTree.Replace(" />", ">")
        contentTree = Regex.Replace(contentTree, "</li>", String.Empty, RegexOptions.IgnoreCase)

        contentTree = HelpGenUtils.CorrectXml(contentTree)
        Return contentTree
    End Function

    ''' <summary>
    ''' Locates the contents file through the .hhp "contents file" key. The first param whose value
    ''' is exactly Forms marks the old branch, and the LI two levels above it is replaced, so a
    ''' rerun replaces the branch instead of adding another. Otherwise the new LI is appended to the
    ''' first body/ul; if there is none, the file is saved unchanged.
    ''' </summary>
    Private Sub CorrectContentFile(ByVal formsContentNode As String)
        If Not File.Exists(AppSettings.HelpProjectFile) Then Exit Sub
        Dim filename = hgaddin2.Utils.GetValueFromHHP(AppSettings.HelpProjectFile, "contents file")
        If Not File.Exists(filename) Then Exit Sub

        Dim doc As New HtmlDocument
        doc.Load(filename)
        Dim newDoc As New HtmlDocument
        newDoc.LoadHtml("<html><body>" & formsContentNode & "</body></html>")
        Dim newNode = newDoc.DocumentNode.SelectSingleNode("//li")

        Dim oldNode = doc.DocumentNode.SelectSingleNode("//param[@value='Forms']")
        If (oldNode IsNot Nothing) Then
            oldNode = oldNode.ParentNode.ParentNode
            oldNode.ParentNode.ReplaceChild(newNode, oldNode)
        Else
            Dim node = doc.DocumentNode.SelectSingleNode("//body/ul")
            If (node IsNot Nothing) Then
                node.AppendChild(newNode)
            End If
        End If

        doc.Save(filename, Encoding.UTF8)
    End Sub

    ''' <summary>
    ''' Takes the first script element from ScriptFile and appends it to the page body. htmlContent
    ''' is replaced only when such an element exists. The page must have a body when a script is
    ''' found.
    ''' </summary>
    Private Sub AddScriptToHtml(ByRef htmlContent As String)
        Dim filename = AppSettings.ScriptFile
        Dim scriptContent As String = String.Empty

        If Not File.Exists(filename) Then Exit Sub

        Dim doc As New HtmlDocument
        doc.LoadHtml(htmlContent)

        Dim body = doc.DocumentNode.SelectSingleNode("//body")

        Using sr As New StreamReader(filename)
            scriptContent = sr.ReadToEnd()
        End Using

        Dim docScript As New HtmlDocument()
        docScript.LoadHtml(scriptContent)

        Dim scriptNode = docScript.DocumentNode.SelectSingleNode("//script")

        If scriptNode IsNot Nothing Then
            body.AppendChild(scriptNode)
            htmlContent = doc.DocumentNode.WriteContentTo()
        End If
    End Sub

    ''' <summary>
    ''' Logs to a file and shows a dialog through UnhandledExceptionManager, passing the three fixed
    ''' texts in the order user, log, technical.
    ''' </summary>
    Friend Shared Sub ReportError(ByVal ex As Exception)
        Dim userMessage As String = "There was an error in hgvb6. This may be due to a programming bug."
        Dim technicalMessage As String = "Try alternative methods of performing the same action."
        Dim logMessage As String = "The action you requested was not performed."

        UnhandledExceptionManager.LogToFile = True
        UnhandledExceptionManager.DisplayDialog = True
        UnhandledExceptionManager.ExceptionHandler(ex, userMessage, logMessage, technicalMessage)
    End Sub

    ''' <summary>
    ''' Returns True to stop the run only when the project has read-only files and the user answers
    ''' No. Answering Yes sets the flag and returns False.
    ''' </summary>
    Private Function StopProcessBecauseIsItemCheckedOut(ByVal applicationObject As VBIDE.VBE, ByVal projectObject As VBProject) As Boolean
        If ProjectHasReadOnlyFiles(projectObject) Then
            If MessageBox.Show("One or more project items have not been checked out.As a result no changes can be made to them.Topic pages however will be generated." & vbCrLf & "Do you want to continue with the Help Generation process?", "Under Source Control", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                mIsProcessAllowedUnderSourceControl = True
            End If

            Return Not mIsProcessAllowedUnderSourceControl
        End If
        Return False
    End Function

    ''' <summary>
    ''' Checks the .vbp file, then every file of every component. item(index) reads the component's
    ''' file names through its default member, numbered 1 to FileCount.
    ''' </summary>
    Private Function ProjectHasReadOnlyFiles(ByVal vb6Project As VBProject) As Boolean
        Dim index As Short

        If IsFileReadOnly(vb6Project.FileName) Then Return True

        For Each item As VBComponent In vb6Project.VBComponents
            For index = 1 To item.FileCount
                If IsFileReadOnly(item(index)) Then Return True
            Next
        Next
        Return False
    End Function

    ''' <summary>
    ''' Any exception, such as for a bad or missing path, makes the file count as writable.
    ''' </summary>
    Public Function IsFileReadOnly(ByVal filepath As String) As Boolean
        Try
            Return New FileInfo(filepath).IsReadOnly
        Catch e As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Runs only when AddJavaScript is set and help.htm is not already in RootFolder, so an
    ''' existing copy is never overwritten. HelpEditorPath points to the editor executable, so the
    ''' ".." removes the file name and the source is the projectfolder folder beside the editor.
    ''' </summary>
    Private Sub CopyHelpFile()
        ' copy help.htm from projectfolder
        Try
            If AppSettings.AddJavaScript Then
                Dim helpFile = Path.Combine(AppSettings.RootFolder, "help.htm")
                If Not File.Exists(helpFile) Then
                    Dim source As String = Path.Combine(hgaddin2.Utils.HelpEditorPath(), "..", "projectfolder", "help.htm")
                    If File.Exists(source) Then
                        File.Copy(source, helpFile)
                    End If
                End If
            End If

        Catch ex As Exception
            ReportError(ex)

        End Try
    End Sub

    ''' <summary>
    ''' Handles forms only, not user controls or user documents. Each form with id 0 gets the next
    ''' multiple-of-10 step above the largest known id: with ids 5 and 120 in use, new forms get
    ''' 130, 140 and so on. Forms that already have an id get it written again unchanged.
    ''' </summary>
    Private Sub AssignHelpContextIds()
        Dim max As Integer = 0

        If _helpContextIds.Count > 0 Then
            max = _helpContextIds.Max()
        End If

        For Each _xmlForm In _xmlForms
            If _xmlForm.ProjectItem.Kind = SupportedProjectItem.ComponentKind.Form Then
                Dim op As New VB6FormProcessor(_xmlForm.ProjectItem)

                If _xmlForm.HelpContextId = 0 Then
                    max += 10
                    _xmlForm.HelpContextId = max
                End If

                Dim exceptionOccurred As Boolean = False

                Try
                    Application.DoEvents()
                    _xmlForm.ProjectItem.Component.Properties.Item("HelpContextId").Value = _xmlForm.HelpContextId
                Catch ex As Exception
                    exceptionOccurred = True
                End Try

                ' If the first write fails, the component is reloaded and activated, and the write
                ' is retried once. A second failure is reported.
                If exceptionOccurred Then
                    Try
                        _xmlForm.ProjectItem.Component.Reload()
                        Application.DoEvents()

                        _xmlForm.ProjectItem.Component.Activate()
                        Application.DoEvents()

                        _xmlForm.ProjectItem.Component.Properties.Item("HelpContextId").Value = _xmlForm.HelpContextId
                    Catch ex As Exception
                        ReportError(ex)

                    End Try
                End If

                ' Only files with a listed source extension are saved. InStr returns the position
                ' of the last four characters, so "frmMain.frm" matches, while a .frx file, for
                ' example, is not saved.
                If _xmlForm.ProjectItem.Component.IsDirty Then
                    For n As Integer = 1 To _xmlForm.ProjectItem.Component.FileCount
                        Dim complnm As String = _xmlForm.ProjectItem.Component(n)

                        If InStr(1, ".frm,.ctl,.pag,.dsr,.bas,.cls,.dob", Right(complnm, 4), CompareMethod.Text) Then
                            Try
                                Application.DoEvents()
                                _xmlForm.ProjectItem.Component.SaveAs(complnm)
                            Catch ex As Exception
                                ReportError(ex)
                            End Try

                        End If
                    Next
                End If

                ' Applies the same hide-or-close rule as ProcessComponent.
                If mWindows.Contains(_xmlForm.ProjectItem.Component.DesignerWindow()) Then
                    _xmlForm.ProjectItem.Component.DesignerWindow().Visible = False
                Else
                    _xmlForm.ProjectItem.Component.DesignerWindow().Close()
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Needs both paths to be set and the alias file's folder to exist. Existing files are renamed
    ''' with a suffix built from the current time to the second, so earlier runs are kept. For each
    ''' form, the alias line maps IDH_ plus the page name to its path relative to RootFolder, and
    ''' the map line pairs that name with its id, for example IDH_frmMain and 130.
    ''' </summary>
    Private Sub ProcessHelpContextIds()
        Dim aliasFile = AppSettings.AliasFile
        Dim mapFile = AppSettings.MapFile

        If aliasFile Is Nothing Or mapFile Is Nothing Then Return
        If Not Directory.Exists(IO.Path.GetDirectoryName(aliasFile)) Then Return

        If File.Exists(aliasFile) Then
            File.Move(aliasFile, aliasFile & "." & DateTime.Now.ToString("yyMMddHHmmss") & ".bak")
        End If

        If File.Exists(mapFile) Then
            File.Move(mapFile, mapFile & "." & DateTime.Now.ToString("yyMMddHHmmss") & ".bak")
        End If

        Dim text_alias As String = String.Empty
        Dim text_map As String = String.Empty

        ' Uses the same Form filter as AssignHelpContextIds, which ran just before, so every id
        ' written here has already been assigned.
        For Each _xmlForm In _xmlForms
            If _xmlForm.ProjectItem.Kind = SupportedProjectItem.ComponentKind.Form Then
                Dim text_item As String = "IDH_" & Path.GetFileNameWithoutExtension(_xmlForm.HtmlFullPath)
                text_alias &= text_item & "=" & hgutils.Utils.GetRelativePath(_xmlForm.HtmlFullPath, AppSettings.RootFolder) & vbCrLf
                text_map &= "#define " & text_item & vbTab & _xmlForm.HelpContextId & vbCrLf
            End If
        Next

        File.WriteAllText(aliasFile, text_alias)
        File.WriteAllText(mapFile, text_map)
    End Sub

    ''' <summary>
    ''' The project's own folder, taken from its .vbp path.
    ''' </summary>
    Private Function GetProjectOutputBuildFolder(ByVal proj As VBIDE.VBProject) As String
        Return Path.GetDirectoryName(proj.FileName)
    End Function

    ''' <summary>
    ''' Overwrites CopyHelpFileTo.txt in RootFolder with one line per open project, each holding
    ''' that project's folder.
    ''' </summary>
    Private Sub CopyHelpFileTo()
        Dim filename = Path.Combine(AppSettings.RootFolder, "CopyHelpFileTo.txt")

        Using writer = New StreamWriter(filename, False, Encoding.Default)
            For Each prj As VBProject In Connect.ApplicationObject.VBProjects
                writer.WriteLine(Me.GetProjectOutputBuildFolder(prj))
            Next

            writer.Flush()
            writer.Close()
        End Using
    End Sub

    ''' <summary>
    ''' The index file comes from the .hhp "index file" key, or defaults to the .hhp name with .hhk
    ''' in RootFolder, so Help.hhp gives Help.hhk. It is created if missing. Every existing form
    ''' page gets an entry for its caption and for each control caption, all pointing at that page.
    ''' </summary>
    Private Sub UpdateIndexFile()
        Dim indexFile As String = hgaddin2.Utils.GetValueFromHHP(AppSettings.HelpProjectFile, "index file")

        If indexFile.Length = 0 Then
            indexFile = Path.Combine(AppSettings.RootFolder, Path.GetFileNameWithoutExtension(AppSettings.HelpProjectFile) & ".hhk")
        End If

        If Not File.Exists(indexFile) Then
            hgaddin2.Utils.CreateIndexFile(indexFile)
        End If

        Dim level As String = String.Empty
        Dim indexlist As List(Of IndexItem) = HHKParser.ParseHHK(indexFile, level)
        ' Entries are made relative to the index file's own folder, which may differ from
        ' RootFolder.
        Dim rootFolder = Path.GetDirectoryName(indexFile)

        If indexlist Is Nothing Then indexlist = New List(Of IndexItem)

        For Each _xmlForm In _xmlForms
            Dim htmlFile As String = _xmlForm.HtmlFullPath

            If File.Exists(htmlFile) Then
                Dim item As IndexItem = HtmlHelpContentTree.Utils.CreateIndexItem(_xmlForm.Caption, htmlFile, rootFolder, indexlist, False)
                If item IsNot Nothing Then indexlist.Add(item)

                For Each control In _xmlForm.Controls
                    ' An error in one control's subtree is ignored, so the remaining controls
                    ' still get entries.
                    Try
                        CreateIndexForControl(control, htmlFile, rootFolder, indexlist)
                    Catch ex As Exception

                    End Try
                Next
            End If
        Next

        HtmlHelpContentTree.Utils.WriteIndexFile(indexFile, indexlist, level)
    End Sub

    ''' <summary>
    ''' Adds an entry for the control's caption when CreateIndexItem returns one, then recurses into
    ''' its children. Every entry points at the form's page.
    ''' </summary>
    Private Sub CreateIndexForControl(ByVal xmlControl As XmlControl, ByVal htmlFile As String, ByVal rootFolder As String, ByVal indexList As List(Of IndexItem))
        Dim item As IndexItem = HtmlHelpContentTree.Utils.CreateIndexItem(xmlControl.Caption, htmlFile, rootFolder, indexList, False)
        If item IsNot Nothing Then indexList.Add(item)
        If xmlControl.Controls Is Nothing Then Exit Sub

        For Each ctrl In xmlControl.Controls
            CreateIndexForControl(ctrl, htmlFile, rootFolder, indexList)
        Next
    End Sub

    ''' <summary>
    ''' Collects the form's id and every nested control id. Zero and negative ids are ignored, and
    ''' duplicates are kept only once.
    ''' </summary>
    Private Sub ExtractHelpContextIds(ByVal form As XmlForm)
        Dim h = form.HelpContextId

        If (h > 0 AndAlso Not _helpContextIds.Contains(h)) Then
            _helpContextIds.Add(h)
        End If

        If form.Controls Is Nothing Then Exit Sub

        For Each control As XmlControl In form.Controls
            ExtractControlHelpContextIds(control)
        Next

    End Sub

    Private Sub ExtractControlHelpContextIds(ByVal control As XmlControl)
        Dim h = control.HelpContextId

        If (h > 0 AndAlso Not _helpContextIds.Contains(h)) Then
            _helpContextIds.Add(h)
        End If

        If control.Controls Is Nothing Then Exit Sub

        For Each c As XmlControl In control.Controls
            ExtractControlHelpContextIds(c)
        Next
    End Sub

    ''' <summary>
    ''' Walks the form's VBControls, matching names at path positions 3, 5, 7 and so on; the form
    ''' type and name at positions 0 and 1 are not checked. For
    ''' "Form.frmMain.Frame.fraOpts.TabControl.SSTab1", it finds fraOpts among the form's controls,
    ''' descends into its contained controls and finds SSTab1. It returns the last matched object,
    ''' or Nothing if a level has no match.
    ''' </summary>
    Private Function GetControlFromFullPath(ByVal controlPath As String, ByVal frmActual As Object) As Object
        Dim control As VBControl = Nothing
        Dim levels As Object = Nothing
        Dim controlObject As Object = Nothing

        If controlPath.Length = 0 Then
            Return control
        End If

        Dim parts As String() = controlPath.Split("."c)
        levels = frmActual.VBControls

        For level As Integer = 3 To parts.Length Step 2
            control = Nothing
            Dim found = False

            For Each control In levels
                Dim name As String = String.Empty

                Try
                    controlObject = control.ControlObject
                    ' Names are read by reflection on the control's object. A control whose name
                    ' cannot be read compares as empty and is passed over.
                    name = controlObject.GetType().InvokeMember("Name", BindingFlags.GetProperty, Nothing, controlObject, Nothing)
                Catch ex As Exception

                End Try

                If name = parts(level) Then
                    found = True
                    Exit For
                End If
            Next

            If Not found Then Return Nothing
            ' The walk descends only while more names remain. If a container exposes no contained
            ' controls, the walk stops and returns the container's object.
            If level + 2 < parts.Length Then
                Try
                    levels = control.ContainedVBControls
                Catch e As Exception
                    levels = Nothing
                End Try

                If levels Is Nothing Then Exit For
            End If
        Next

        Return controlObject
    End Function
End Class
End Namespace
