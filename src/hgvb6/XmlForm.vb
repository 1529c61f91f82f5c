' Holds one form description that is read from XML, adjusted for help generation and written back
' out as XML. The main constructor parses the first VBForm element. Parse reads the root
' attributes into fields, then builds XmlMenu and XmlControl objects for the menus, toolbars,
' status bars and controls, and each of those parses its own node. Adjust then fills in missing
' client-area offsets from CNonClientMetrics, repositions TabPage children for .NET source
' projects and gives containers and tab pages their picture paths. SortControlsUsingTabIndex then
' reorders the top-level controls. XmlDocument serialises the same state back into a fresh
' document, and Terminate releases the control and menu trees once.
Option Strict Off
Option Explicit On
Imports HtmlAgilityPack

Namespace hgvb6
Public Class XmlForm

    Private Const mcstrModuleName As String = "XmlForm"

    ''' <summary>
    ''' Top-level controls, keyed by control name, in the order that SortControlsUsingTabIndex
    ''' leaves them; each XmlControl carries its own nested Controls collection, which AllControls
    ''' and the Adjust helpers walk.
    ''' </summary>
    Private mcolControls As New Collection
    Private mcolMenus As New Collection
    Private mobjMenu As XmlControl
    Private mcolToolBars As New Collection
    Private mcolStatusBars As New Collection
    ''' <summary>
    ''' Both documented collections are replaced with new empty ones at the end of every successful
    ''' Parse and are otherwise only handed out through their properties.
    ''' </summary>
    Private mcolDocumentedMenus As New Collection
    Private mcolDocumentedControls As New Collection

    ''' <summary>
    ''' Set by the first Terminate call so later calls do nothing instead of walking collections
    ''' that are already Nothing.
    ''' </summary>
    Private mfTerminated As Boolean
    Private mstrName As String = String.Empty
    ''' <summary>
    ''' Starts as "Form" and becomes the root element name in Parse; XPath lookups for the child
    ''' collections and the root element written by XmlDocument both use it.
    ''' </summary>
    Private mstrType As String = "Form"
    Private mstrOriginalClassName As String = String.Empty
    Private mstrText As String = String.Empty
    Private mintWidth As Integer
    Private mintHeight As Integer
    Private mintClientAreaOffsetX As Integer
    Private mintClientAreaOffsetY As Integer
    Private mintAutoScaleBaseWidth As Integer
    Private mintAutoScaleBaseHeight As Integer
    Private mintHelpContextId As Integer
    Private mstrPicFileName As String = String.Empty
    Private mstrPicFullPath As String = String.Empty
    Private mstrHtmlFileName As String = String.Empty
    Private mstrHtmlFullPath As String = String.Empty
    Private mstrSourceProjectType As String = String.Empty
    Private mstrSourceProjectName As String = String.Empty
    Private mstrSourceProjectFullName As String = String.Empty
    Private mfHasMap As Boolean
    Private mstrCharset As String = String.Empty
    Private mstrLanguage As String = String.Empty
    Private mstrStylesheetFullPath As String = String.Empty
    Private mstrNamePrefix As String = String.Empty
    Private mstrDescription As String = String.Empty
    Private mintSourceObjectType As Integer
    ''' <summary>
    ''' Default 2 applies only until Parse runs, which stores -1 when the BorderStyle attribute is
    ''' missing; the offset functions add border width only when this is greater than 0.
    ''' </summary>
    Private mintBorderStyle As Integer = 2
    Private mintNewHelpContextIdsCount As Integer
    Private mstrGuiObjectSubType As String = String.Empty
    ''' <summary>
    ''' Read from the HWND attribute and written back only when non-zero.
    ''' </summary>
    Private mintHwnd As Integer
    ''' <summary>
    ''' When the Indexes attribute is empty, Parse fills this from MakeIndexValue applied to the
    ''' caption.
    ''' </summary>
    Private mstrIndexes As String = String.Empty
    Private mProjectItem As SupportedProjectItem = Nothing
    ''' <summary>
    ''' Only top-level controls whose ControlType is exactly "Label" are collected here, in document
    ''' order; sorting by tab index does not reorder this list.
    ''' </summary>
    Private _labels As List(Of XmlControl) = New List(Of XmlControl)
    ''' <summary>
    ''' The constructor overwrites this with the extension of the picture path; AdjustControl builds
    ''' its file names from its own local ".png" instead.
    ''' </summary>
    Private mstrPicFileExt As String = ".png"
    ''' <summary>
    ''' Set by Adjust from the directory of the HTML path, or of the picture path when the HTML path
    ''' has none.
    ''' </summary>
    Private mstrFolderForGeneratedHelp As String = String.Empty
    ''' <summary>
    ''' Set by Adjust; its base name is the first argument AdjustControl passes to
    ''' GetComponentFileName when naming control pictures.
    ''' </summary>
    Private mstrCompHtmlFileName As String = String.Empty

    Friend Property ProjectItem() As SupportedProjectItem
        Get
            Return mProjectItem
        End Get
        Set(ByVal Value As SupportedProjectItem)
            mProjectItem = Value
        End Set
    End Property

    Friend ReadOnly Property SourceProjectType() As String
        Get
            SourceProjectType = mstrSourceProjectType
        End Get
    End Property

    Friend Property SourceProjectName() As String
        Get
            SourceProjectName = mstrSourceProjectName
        End Get
        Set(ByVal Value As String)
            mstrSourceProjectName = Value
        End Set
    End Property

    Friend ReadOnly Property Menus() As Collection
        Get
            Menus = mcolMenus
        End Get
    End Property

    Friend ReadOnly Property ToolBars() As Collection
        Get
            ToolBars = mcolToolBars
        End Get
    End Property

    Friend ReadOnly Property StatusBars() As Collection
        Get
            StatusBars = mcolStatusBars
        End Get
    End Property

    Friend ReadOnly Property Controls() As Collection
        Get
            Controls = mcolControls
        End Get
    End Property

    Friend ReadOnly Property Labels() As List(Of XmlControl)
        Get
            Labels = _labels
        End Get
    End Property

    Friend ReadOnly Property DocumentedControls() As Collection
        Get
            DocumentedControls = mcolDocumentedControls
        End Get
    End Property

    Friend ReadOnly Property DocumentedMenus() As Collection
        Get
            DocumentedMenus = mcolDocumentedMenus
        End Get
    End Property

    Friend Property Name() As String
        Get
            Name = mstrName
        End Get
        Set(ByVal Value As String)
            mstrName = Value
        End Set
    End Property

    Friend Property Indexes() As String
        Get
            Indexes = mstrIndexes
        End Get
        Set(ByVal Value As String)
            mstrIndexes = Value
        End Set
    End Property

    ''' <summary>
    ''' Takes the file name of the stored HTML path without its extension, so "help\main.htm" gives
    ''' "main" and XmlFileName then gives "main.xml".
    ''' </summary>
    Friend ReadOnly Property UniqueName() As String
        Get
            ' Create HTML Help FileName
            UniqueName = System.IO.Path.GetFileNameWithoutExtension(mstrHtmlFullPath)
        End Get
    End Property

    Friend ReadOnly Property XmlFileName() As String
        Get
            XmlFileName = UniqueName & ".xml"
        End Get
    End Property

    ''' <summary>
    ''' Caption and Text read and write the same field, so setting either one changes both.
    ''' </summary>
    Friend Property Caption() As String
        Get
            Caption = Text
        End Get
        Set(ByVal Value As String)
            mstrText = Value
        End Set
    End Property

    Friend Property Text() As String
        Get
            Text = mstrText
        End Get
        Set(ByVal Value As String)
            mstrText = Value
        End Set
    End Property

    Friend Property Width() As Integer
        Get
            Width = mintWidth
        End Get
        Set(ByVal Value As Integer)
            mintWidth = Value
        End Set
    End Property

    Friend Property Height() As Integer
        Get
            Height = mintHeight
        End Get
        Set(ByVal Value As Integer)
            mintHeight = Value
        End Set
    End Property

    Friend Property ClientAreaOffsetX() As Integer
        Get
            ClientAreaOffsetX = mintClientAreaOffsetX
        End Get
        Set(ByVal Value As Integer)
            mintClientAreaOffsetX = Value
        End Set
    End Property

    Friend Property ClientAreaOffsetY() As Integer
        Get
            ClientAreaOffsetY = mintClientAreaOffsetY
        End Get
        Set(ByVal Value As Integer)
            mintClientAreaOffsetY = Value
        End Set
    End Property

    Friend Property HelpContextId() As Integer
        Get
            HelpContextId = mintHelpContextId
        End Get
        Set(ByVal Value As Integer)
            mintHelpContextId = Value
        End Set
    End Property

    Friend Property NewHelpContextIdsCount() As Integer
        Get
            NewHelpContextIdsCount = mintNewHelpContextIdsCount
        End Get
        Set(ByVal Value As Integer)
            mintNewHelpContextIdsCount = Value
        End Set
    End Property

    Friend ReadOnly Property Type() As String
        Get
            Type = mstrType
        End Get
    End Property

    Friend ReadOnly Property OriginalClassName() As String
        Get
            OriginalClassName = mstrOriginalClassName
        End Get
    End Property

    ''' <summary>
    ''' Rebuilds the picture path under a relative "images" folder from the stored file name, e.g.
    ''' "pics\frm.png" gives "images\frm.png"; XmlDocument uses AppSettings.PictureFolderName
    ''' instead of this property.
    ''' </summary>
    Friend ReadOnly Property PicLocalPath() As String
        Get
            Return IO.Path.Combine("images", System.IO.Path.GetFileName(mstrPicFullPath))
        End Get
    End Property

    ''' <summary>
    ''' A stored value with no directory part, such as "frm.png", is returned combined with
    ''' AppSettings.RootFolder; a value with a directory, such as "pics\frm.png", comes back
    ''' unchanged.
    ''' </summary>
    Friend Property PicFullPath() As String
        Get
            Dim strPath As String = System.IO.Path.GetDirectoryName(mstrPicFullPath)
            If strPath.Length = 0 Then
                strPath = System.IO.Path.Combine(AppSettings.RootFolder, mstrPicFullPath)
                If strPath.Length = 0 Then
                    strPath = mstrPicFullPath
                End If
                Return strPath
            Else
                Return mstrPicFullPath
            End If
        End Get
        Set(ByVal Value As String)
            mstrPicFullPath = Value
        End Set
    End Property

    ''' <summary>
    ''' Resolves the stored HTML path the same way as PicFullPath: a bare file name is combined with
    ''' AppSettings.RootFolder, and anything with a directory is returned as stored.
    ''' </summary>
    Friend Property HtmlFullPath() As String
        Get
            Dim strPath As String = System.IO.Path.GetDirectoryName(mstrHtmlFullPath)
            If strPath.Length = 0 Then
                strPath = System.IO.Path.Combine(AppSettings.RootFolder, mstrHtmlFullPath)
                If strPath.Length = 0 Then
                    strPath = mstrPicFullPath
                End If
                Return strPath
            Else
                Return mstrHtmlFullPath
            End If
        End Get
        Set(ByVal Value As String)
            mstrHtmlFullPath = Value
        End Set
    End Property

    Friend Property HasMap() As Boolean
        Get
            HasMap = mfHasMap
        End Get
        Set(ByVal Value As Boolean)
            mfHasMap = Value
        End Set
    End Property

    Friend Property Charset() As String
        Get
            Charset = mstrCharset
        End Get
        Set(ByVal Value As String)
            mstrCharset = Value
        End Set
    End Property

    Friend Property Description() As String
        Get
            Description = mstrDescription
        End Get
        Set(ByVal Value As String)
            mstrDescription = Value
        End Set
    End Property

    Friend Property Language() As String
        Get
            Language = mstrLanguage
        End Get
        Set(ByVal Value As String)
            mstrLanguage = Value
        End Set
    End Property

    ''' <summary>
    ''' Unlike the picture and HTML getters, an empty stored value stays empty here instead of
    ''' turning into the root folder; a bare file name is combined with AppSettings.RootFolder.
    ''' </summary>
    Friend Property StylesheetFullPath() As String
        Get

            Dim strPath As String = System.IO.Path.GetDirectoryName(mstrStylesheetFullPath)
            If strPath.Length = 0 Then
                If mstrStylesheetFullPath.Length > 0 Then
                    Return System.IO.Path.Combine(AppSettings.RootFolder, mstrStylesheetFullPath)
                Else
                    Return String.Empty
                End If
            Else
                Return mstrStylesheetFullPath
            End If
        End Get
        Set(ByVal Value As String)
            mstrStylesheetFullPath = Value
        End Set
    End Property

    Friend Property NamePrefix() As String
        Get
            NamePrefix = mstrNamePrefix
        End Get
        Set(ByVal Value As String)
            mstrNamePrefix = Value
        End Set
    End Property

    Friend ReadOnly Property SourceObjectType() As Integer
        Get
            SourceObjectType = mintSourceObjectType
        End Get
    End Property

    Friend Property BorderStyle() As Integer
        Get
            BorderStyle = mintBorderStyle
        End Get
        Set(ByVal Value As Integer)
            mintBorderStyle = Value
        End Set
    End Property

    ''' <summary>
    ''' True once at least one menu has been accepted by ParseMenuCollection, which skips menus that
    ''' have an empty or repeated name.
    ''' </summary>
    Friend ReadOnly Property HasMenu() As Boolean
        Get
            HasMenu = (Me.Menus.Count > 0)
        End Get
    End Property

    ''' <summary>
    ''' Leaves every field at its declared default; no parsing, adjusting or sorting takes place.
    ''' </summary>
    Sub New()
    End Sub

    Public Sub New(ByVal Document As System.Xml.XmlDocument, _
                        ByVal PictureFullPath As String, _
                        ByVal HtmlFullPath As String)
        ' Errors inside LoadXml are swallowed, so a document without a VBForm element still gives
        ' a form whose paths are set from the arguments and that has empty collections.
        LoadXml(Document)
        Me.HasMap = True

        ' These arguments replace whatever paths Parse read from the attributes; Adjust, which
        ' runs next, derives the help folder and component file name from them, so they must be
        ' set before it.
        mstrPicFullPath = PictureFullPath
        mstrPicFileExt = System.IO.Path.GetExtension(PictureFullPath)
        mstrHtmlFullPath = HtmlFullPath

        ' adjust object  &  attributes for the help generation
        Adjust()

        ' Control contained in this form can have tabindex.
        ' Sort them accoriding to the tabindex
        SortControlsUsingTabIndex()
    End Sub

    ''' <summary>
    ''' On Error Resume Next lets one failing child Terminate be skipped without stopping the rest
    ''' of the teardown.
    ''' </summary>
    Public Sub Terminate()
        ' Assume success
        On Error Resume Next

        If Not mfTerminated Then
            Dim objCtl As XmlControl
            Dim objMenu As XmlMenu
            Dim i As Integer

            If (mcolControls Is Nothing) = False Then
                ' Walks the 1-based Collection from the last item down to the first.
                For i = mcolControls.Count To 1 Step -1
                    objCtl = CType(mcolControls.Item(i), XmlControl)
                    objCtl.Terminate()
                    objCtl = Nothing
                Next
            End If
            mcolControls = Nothing

            If (mcolMenus Is Nothing) = False Then
                For i = mcolMenus.Count To 1 Step -1
                    objMenu = CType(mcolMenus.Item(i), XmlMenu)
                    objMenu.Terminate()
                    objMenu = Nothing
                Next
            End If
            mcolMenus = Nothing

            mobjMenu = Nothing

            mfTerminated = True
        End If
    End Sub

    ''' <summary>
    ''' Flattens the control tree depth first: each control is added, followed at once by all of its
    ''' descendants, so A (children A1, A2) and then B give A, A1, A2, B. With no arguments it
    ''' starts from the top-level controls and a new collection; the recursive call passes the same
    ''' collection ByRef along with the child. Items are added without keys, so repeated names cause
    ''' no error. Toolbars, status bars and menus are not included.
    ''' </summary>
    Public Function AllControls(Optional ByRef rcol As Collection = Nothing, Optional ByRef rctl As XmlControl = Nothing) As Collection

        Dim objCtl As XmlControl
        Dim objCtls As Collection

        If (rcol Is Nothing) = True Then
            AllControls = New Collection
        Else
            AllControls = rcol
        End If

        If (rctl Is Nothing) = True Then
            objCtls = mcolControls
        Else
            objCtls = rctl.Controls
        End If

        If objCtls.Count > 0 Then
            For Each objCtl In objCtls
                AllControls.Add(objCtl)
                ' Recursion appends into the same collection; the returned reference is ignored
                ' because it is the one already held.
                AllControls(AllControls, objCtl)
            Next
        End If

    End Function

    ''' <summary>
    ''' Reads a file, prefers a Form element under MyXaml and falls back to the first Form element
    ''' anywhere, then hands its outer XML to Parse and ignores Parse's result. Any exception jumps
    ''' to Err_Load, which only leaves the Sub, so a failed load leaves the form as it was or partly
    ''' filled.
    ''' </summary>
    Public Sub Load(ByVal xmlFileFullPath As String)
        ' Contains everything that has been read from the control
        Dim document As Xml.XmlDocument
        Dim vstrXml As String
        Dim vntXmlNode As Xml.XmlNode

        ' Assume success
10:     On Error GoTo Err_Load
        document = New System.Xml.XmlDocument
        ' With no resolver, external DTDs and entities referenced by the file are not fetched
        ' while loading.
        document.XmlResolver = Nothing

        ' Load
        document.Load(xmlFileFullPath)

        ' Load Form collection
        vntXmlNode = document.SelectSingleNode("//MyXaml/Form")
70:     If vntXmlNode Is Nothing Then
80:         vntXmlNode = document.SelectSingleNode("//Form")
90:     End If

130:    If Not vntXmlNode Is Nothing Then
            ' Save everything as a string
140:        vstrXml = vntXmlNode.OuterXml

            ' Parse the string
            Parse(vstrXml)
180:    End If
Exit_Load:

240:    Exit Sub
' Resume Exit_Load clears the error and leaves quietly; callers get no sign of failure.
Err_Load:

270:    Resume Exit_Load
        Resume
    End Sub

    ''' <summary>
    ''' Looks for the first Form element anywhere in the string, not VBForm; parse errors in the
    ''' string end the call silently.
    ''' </summary>
    Public Sub LoadXml(ByVal XMLSTr As String)
        Dim ostrStr As String
        Dim oxDoc As Xml.XmlDocument
        Dim oxNode As Xml.XmlNode
        ' Assume success
        On Error GoTo Err_LoadXML

        oxDoc = New Xml.XmlDocument
        oxDoc.XmlResolver = Nothing


        oxDoc.LoadXml(XMLSTr)
        oxNode = oxDoc.SelectSingleNode("//Form")
        If oxNode Is Nothing = False Then
            ostrStr = oxNode.OuterXml
            Parse(ostrStr)
        End If

Exit_LoadXML:

        Exit Sub

Err_LoadXML:

        Resume Exit_LoadXML
    End Sub


    ''' <summary>
    ''' Used by the main constructor; looks only for a VBForm element, and any exception, including
    ''' a Nothing document, is swallowed.
    ''' </summary>
    Public Sub LoadXml(ByVal xmlDocument As Xml.XmlDocument)
        Try
            Dim _XmlNode = xmlDocument.SelectSingleNode("//VBForm")
            If _XmlNode IsNot Nothing Then
                Parse(_XmlNode.OuterXml)
            End If

        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Returns 0 on success, the error number on a runtime error, or the first non-zero result of a
    ''' control's Parse. Root attributes are read first, then the menus, toolbars and status bars,
    ''' then the controls, and finally bookmark names are assigned. Existing collections are not
    ''' cleared first, so a second load adds to what is already there.
    ''' </summary>
    Private Function Parse(ByVal XmlStr As String) As Integer

        Dim strValue As String
        Dim vntXmlNode As Xml.XmlNode

        Dim strHtmlFullPath As String
        Dim strPicFullPath As String
        Dim strClientAreaOffset As String
        Dim strFormWindowSize As String
        Dim vxdocForm As Xml.XmlDocument
        Dim strCtlKey As String


        Dim lngRet As Integer
        ' Assume Success
        On Error GoTo Err_Parse
        Dim vxctlControl As XmlControl
        Dim vcolTable As Collection
        Dim objTableCaptions As XmlControl

        Dim vstrArr() As String


        vxdocForm = New Xml.XmlDocument
        vxdocForm.XmlResolver = Nothing

        ' Load the passed in string as an XML doc
        vxdocForm.LoadXml(XmlStr)
        ' A root element named VBForm, or Form as Load and LoadXml find it, is accepted. Any other
        ' root raises the error below, which goes to Err_Parse and returns that number with every
        ' field left as it was.
        vntXmlNode = vxdocForm.SelectSingleNode("VBForm")
        If vntXmlNode Is Nothing Then vntXmlNode = vxdocForm.SelectSingleNode("Form")

        ' Locate the startpoint
        If vntXmlNode Is Nothing = True Then
            ' Identify the type is not properly set
            ' not fatal yet
            Err.Raise(-2147221502, _
                        "XmlForm.Parse", "Undefined source object tag")

        Else
            mintSourceObjectType = 2
            ' The root name is kept, so a form read from a Form root is written back by
            ' XmlDocument with a Form root rather than VBForm.
            mstrType = vntXmlNode.Name

        End If


        mstrName = GetXmlAttributeValue(vntXmlNode.Attributes("Name"))

        ' The Text attribute wins; Caption is read only when Text is empty.
        mstrText = GetXmlAttributeValue(vntXmlNode.Attributes("Text"))
        If mstrText.Length = 0 Then
            mstrText = GetXmlAttributeValue(vntXmlNode.Attributes("Caption"))
        End If
        ' Picture path order: PicFullPath as written, then PicFileName as written (the PicFullPath
        ' getter later combines a bare name with the root folder), then AppSettings.PictureFolder
        ' itself.
        strPicFullPath = GetXmlAttributeValue(vntXmlNode.Attributes("PicFullPath"))
        If strPicFullPath.Length = 0 Then
            strPicFullPath = GetXmlAttributeValue(vntXmlNode.Attributes("PicFileName"))
            If strPicFullPath.Length = 0 Then strPicFullPath = AppSettings.PictureFolder
        End If
        ' HtmlFileName is joined to AppSettings.RootFolder, so "main.htm" becomes
        ' RootFolder\main.htm; HtmlFullPath is taken as written.
        strHtmlFullPath = GetXmlAttributeValue(vntXmlNode.Attributes("HtmlFullPath"))
        If strHtmlFullPath.Length = 0 Then
            strHtmlFullPath = GetXmlAttributeValue(vntXmlNode.Attributes("HtmlFileName"))
            If strHtmlFullPath.Length > 0 Then
                strHtmlFullPath = IO.Path.Combine(AppSettings.RootFolder, strHtmlFullPath)
            End If
        End If

        ' With neither HTML attribute present, the stored path is the root folder itself, so
        ' UniqueName then gives that folder's last name.
        If strHtmlFullPath.Length = 0 Then
            strHtmlFullPath = AppSettings.RootFolder
        End If

        mstrPicFullPath = strPicFullPath
        mstrHtmlFullPath = strHtmlFullPath
        mintHelpContextId = ToInteger(GetXmlAttributeValue(vntXmlNode.Attributes("HelpContextId")))

        mintNewHelpContextIdsCount = ToInteger(GetXmlAttributeValue(vntXmlNode.Attributes("NewHelpContextIdsCount")))
        mintHwnd = ToInteger(GetXmlAttributeValue(vntXmlNode.Attributes("HWND")))

        ' The attribute must contain exactly one comma: "640, 480" sets width 640 and height 480,
        ' while "640" or "1,2,3" leaves both unchanged. Each part is trimmed, which matches the ",
        ' " separator that XmlDocument writes.
        strFormWindowSize = GetXmlAttributeValue(vntXmlNode.Attributes("WindowSize"))
        If strFormWindowSize.Length > 0 Then
            vstrArr = Split(strFormWindowSize, ",")
            If UBound(vstrArr) = 1 Then
                mintWidth = ToInteger(vstrArr(0).Trim)
                mintHeight = ToInteger(vstrArr(1).Trim)
            End If
        End If

        ' Same one-comma rule as WindowSize; XmlDocument writes this pair back only when the base
        ' width is above 0.
        strFormWindowSize = GetXmlAttributeValue(vntXmlNode.Attributes("AutoScaleBaseSize"))
        If strFormWindowSize.Length > 0 Then
            vstrArr = Split(strFormWindowSize, ",")
            If UBound(vstrArr) = 1 Then
                mintAutoScaleBaseWidth = ToInteger(vstrArr(0).Trim)
                mintAutoScaleBaseHeight = ToInteger(vstrArr(1).Trim)
            End If
        End If

        ' Same one-comma rule; offsets that stay 0 here are later filled from system metrics by
        ' Adjust on the constructor path.
        strClientAreaOffset = GetXmlAttributeValue(vntXmlNode.Attributes("ClientAreaOffset"))
        If strClientAreaOffset.Length > 0 Then
            vstrArr = Split(strClientAreaOffset, ",")
            If UBound(vstrArr) = 1 Then
                mintClientAreaOffsetX = ToInteger(vstrArr(0).Trim)
                mintClientAreaOffsetY = ToInteger(vstrArr(1).Trim)
            End If
        End If
        mstrOriginalClassName = GetXmlAttributeValue(vntXmlNode.Attributes("OriginalClassName"))
        ' HasMap read here is overwritten with True by the main constructor.
        mfHasMap = ToBoolean(GetXmlAttributeValue(vntXmlNode.Attributes("HasMap")))
        mstrCharset = GetXmlAttributeValue(vntXmlNode.Attributes("Charset"))

        ' 29-9-2016
        mstrDescription = GetXmlAttributeValue(vntXmlNode.Attributes("Description"))

        mstrLanguage = GetXmlAttributeValue(vntXmlNode.Attributes("Language"))
        mstrStylesheetFullPath = GetXmlAttributeValue(vntXmlNode.Attributes("Stylesheet"))
        mstrSourceProjectType = GetXmlAttributeValue(vntXmlNode.Attributes("SourceProjectType"))
        mstrSourceProjectName = GetXmlAttributeValue(vntXmlNode.Attributes("SourceProjectName"))
        mstrSourceProjectFullName = GetXmlAttributeValue(vntXmlNode.Attributes("SourceProjectFullName"))
        ' A prefix already set before Parse is kept, so the attribute only fills an empty prefix.
        If mstrNamePrefix.Length = 0 Then
            mstrNamePrefix = GetXmlAttributeValue(vntXmlNode.Attributes("NamePrefix"))
        End If

        ' A missing attribute gives -1, not the field's default of 2, so the offset functions then
        ' add no border width; XmlDocument writes -1 back as "-1".
        strValue = GetXmlAttributeValue(vntXmlNode.Attributes("BorderStyle"))
        If strValue.Length > 0 Then
            mintBorderStyle = ToInteger(strValue)
        Else
            mintBorderStyle = -1
        End If

        ' v6.0.3 - GUIObjectSubType added On 03MAY09
        mstrGuiObjectSubType = GetXmlAttributeValue(vntXmlNode.Attributes("GUIObjectSubType"))
        ' Falls back to MakeIndexValue of the caption just parsed; XmlDocument never writes
        ' Indexes, so a reloaded form always recomputes it this way.
        mstrIndexes = GetXmlAttributeValue(vntXmlNode.Attributes("Indexes"))
        If mstrIndexes.Length = 0 Then
            mstrIndexes = MakeIndexValue(Me.Caption)
        End If

        ' Menu
        ParseMenuCollection(vxdocForm, "Menus", mcolMenus)

        ' Toolbars
        ParseControlsCollection(vxdocForm, "ToolBars", mcolToolBars)

        ' Statusbars
        ParseControlsCollection(vxdocForm, "StatusBars", mcolStatusBars)

        ' Controls
        Dim xControlsCollection As Xml.XmlNode
        ' The first Controls node under an element named like the root, anywhere in the document,
        ' is used.
        xControlsCollection = vxdocForm.SelectSingleNode("//" & mstrType & "/Controls")


        ' Like the other collections, the Controls node is found with the same root-name XPath, so
        ' its children are the top-level controls only; nesting is handled by each XmlControl's
        ' Parse.
        If xControlsCollection IsNot Nothing Then
            Dim xcolControls As Xml.XmlNodeList
            xcolControls = xControlsCollection.ChildNodes
            ' Add the Controls
            If xcolControls IsNot Nothing Then


                If xcolControls.Count > 0 Then

                    For strIdx = 0 To xcolControls.Count - 1
                        vntXmlNode = xcolControls.Item(strIdx)
                        vxctlControl = New XmlControl
                        ' The form's client offset is copied into each control before parsing;
                        ' Adjust later changes only the form's own offset properties, not this
                        ' rectangle.
                        vxctlControl.FormOffset = New System.Drawing.Rectangle(ClientAreaOffsetX, ClientAreaOffsetY, 0, 0)
                        vxctlControl.Init(1, Me)

                        lngRet = vxctlControl.Parse(vntXmlNode.OuterXml)
                        ' A non-zero result from a control's Parse stops at that node and is
                        ' returned. Later controls, the bookmark names and the reset of the
                        ' documented collections are all skipped.
                        If lngRet Then
                            Parse = lngRet
                            GoTo Exit_Parse
                        End If

                        ' The control name is the key. A repeated name raises error 457, and
                        ' Err_Parse then adds "_" and retries, so a second "Text1" is stored as
                        ' "Text1_" and a third as "Text1__", after both earlier keys clash.
                        strCtlKey = vxctlControl.Name
                        mcolControls.Add(vxctlControl, strCtlKey)
                        ' Only controls at this top level reach Labels; nested labels are not
                        ' added.
                        If vxctlControl.ControlType = "Label" Then
                            _labels.Add(vxctlControl)
                        End If
                    Next
                End If
            End If
        End If

        ' Create a new collection
        vcolTable = New Collection
        ' A throwaway XmlControl is used only to call AssignControlsBookmarkNames over the
        ' top-level controls with a fresh scratch collection, which is dropped straight
        ' afterwards.
        objTableCaptions = New XmlControl

        ' Pass in a new collection of Methods to add to the Type
        objTableCaptions.AssignControlsBookmarkNames(mcolControls, vcolTable)
        vcolTable = Nothing

        ' Reached only when every control parsed, so a failed Parse leaves the previous documented
        ' collections in place.
        mcolDocumentedControls = New Collection
        mcolDocumentedMenus = New Collection

Exit_Parse:

        Exit Function

Err_Parse:

        ' Error 457 is the duplicate-key error of Collection.Add; Resume re-runs the Add with the
        ' lengthened key.
        If Err.Number = 457 Then
            ' Dup key added to a collection
            strCtlKey &= "_" ' ms-help://MS.VSCC.v90/MS.MSDN.v90/MS.VisualStudio.v90.en/dv_vbcn7/html/7d2cd4c6-8838-4fbb-aab3-b16aab61341d.htm
            Resume
        End If
        ' Any other error becomes the return value; fields assigned before the failure keep their
        ' new values.
        Parse = Err.Number
        Resume Exit_Parse
        Resume
    End Function

    ''' <summary>
    ''' Writes the form into an indented UTF-8 memory stream and reloads it into a new XmlDocument.
    ''' The root element is named after mstrType. WindowSize, ClientAreaOffset and BorderStyle are
    ''' always written, and the other attributes only when they are non-empty or non-zero. Children
    ''' follow in the order ToolBars, Menus, Controls, StatusBars, and each item writes itself
    ''' through AddXML.
    ''' </summary>
    Friend Function XmlDocument() As Xml.XmlDocument
        Dim vmemstr As System.IO.MemoryStream
        Dim vxdocForm As System.Xml.XmlDocument

        vmemstr = New System.IO.MemoryStream()
        Dim oXTw As Xml.XmlTextWriter = New Xml.XmlTextWriter(vmemstr, System.Text.Encoding.UTF8)

        With oXTw
            .Formatting = Xml.Formatting.Indented
            .Indentation = 2

            .WriteStartDocument()
            .WriteStartElement(mstrType)

            .WriteAttributeString("Name", Me.Name)
            .WriteAttributeString("Text", mstrText)


            If mintAutoScaleBaseWidth > 0 Then
                ' Pairs use ", " as the separator; Parse trims each part, so the values read back
                ' unchanged.
                .WriteAttributeString("AutoScaleBaseSize", CStr(mintAutoScaleBaseWidth) & ", " & CStr(mintAutoScaleBaseHeight))
            End If
            .WriteAttributeString("WindowSize", CStr(mintWidth) & ", " & CStr(mintHeight))
            .WriteAttributeString("ClientAreaOffset", CStr(mintClientAreaOffsetX) & ", " & CStr(mintClientAreaOffsetY))
            .WriteAttributeString("BorderStyle", CStr(mintBorderStyle))
            If mfHasMap Then
                .WriteAttributeString("HasMap", "True")
            End If
            If mstrCharset.Length > 0 Then
                .WriteAttributeString("Charset", mstrCharset)
            End If
            ' 29-9-2016
            If mstrDescription.Length > 0 Then
                .WriteAttributeString("Description", mstrDescription)
            End If
            ' 03-11-2016
            If mstrLanguage.Length > 0 Then
                .WriteAttributeString("Language", mstrLanguage)
            End If
            If mstrStylesheetFullPath.Length > 0 Then
                .WriteAttributeString("Stylesheet", System.IO.Path.GetFileName(mstrStylesheetFullPath))
            End If
            If mstrNamePrefix.Length > 0 Then .WriteAttributeString("NamePrefix", mstrNamePrefix)
            ' Written as PictureFolderName plus the file name, and Parse takes PicFileName as
            ' written, so a reload gets this relative path rather than the full one.
            If mstrPicFullPath.Length > 0 Then
                ' 23-3-2018
                .WriteAttributeString("PicFileName", IO.Path.Combine(AppSettings.PictureFolderName, System.IO.Path.GetFileName(mstrPicFullPath)))
            End If
            ' Only the file name is written; Parse joins HtmlFileName to AppSettings.RootFolder on
            ' reload.
            If mstrHtmlFullPath.Length > 0 Then .WriteAttributeString("HtmlFileName", System.IO.Path.GetFileName(mstrHtmlFullPath))
            ' HelpContextId is written when it is -1 or positive, so 0 and other negative values
            ' are left out.
            If mintHelpContextId = -1 Or mintHelpContextId > 0 Then
                .WriteAttributeString("HelpContextId", CStr(mintHelpContextId))
            End If
            If mintNewHelpContextIdsCount > 0 Then
                .WriteAttributeString("NewHelpContextIdsCount", CStr(mintNewHelpContextIdsCount))
            End If
            If mstrSourceProjectType.Length > 0 Then
                .WriteAttributeString("SourceProjectType", mstrSourceProjectType)
            End If
            If mstrSourceProjectName.Length > 0 Then
                .WriteAttributeString("SourceProjectName", mstrSourceProjectName)
            End If
            If OriginalClassName.Length > 0 Then
                .WriteAttributeString("OriginalClassName", OriginalClassName)
            End If
            If mstrGuiObjectSubType.Length > 0 Then
                .WriteAttributeString("GUIObjectSubType", mstrGuiObjectSubType)
            End If

            If mintHwnd <> 0 Then
                .WriteAttributeString("HWND", CStr(mintHwnd))
            End If

            ' Toolbars
            If mcolToolBars.Count > 0 Then
                ' Toolbars are written before menus and controls, while the status bars come last.
                .WriteStartElement("ToolBars")
                Dim oToolbar As XmlControl
                For Each oToolbar In mcolToolBars
                    oToolbar.AddXML(oXTw)
                Next
                .WriteEndElement()
            End If


            ' Menu
            If mcolMenus.Count > 0 Then
                .WriteStartElement("Menus")
                Dim oMnu As XmlMenu
                For Each oMnu In mcolMenus
                    oMnu.AddXML(oXTw)
                Next
                .WriteEndElement()
            End If

            ' add controls
            If mcolControls.Count > 0 Then
                .WriteStartElement("Controls")

                Dim octl As XmlControl
                For Each octl In mcolControls
                    octl.AddXML(oXTw)
                Next octl

                .WriteEndElement()
            End If

            ' Statusbars
            If mcolStatusBars.Count > 0 Then
                .WriteStartElement("StatusBars")

                Dim octl As XmlControl
                For Each octl In mcolStatusBars
                    octl.AddXML(oXTw)
                Next octl

                .WriteEndElement()
            End If

            .WriteEndElement()
            .WriteEndDocument()
            .Flush()
        End With
        ' Writing left the stream at its end; rewinding is needed or ReadToEnd would return an
        ' empty string.
        vmemstr.Position = 0

        'Create new XmlDocument
        vxdocForm = New System.Xml.XmlDocument()
        ' The reader detects and skips the UTF-8 byte order mark that the writer emits, so LoadXml
        ' receives plain text.
        Using sr As New System.IO.StreamReader(vmemstr, System.Text.Encoding.UTF8)
            vxdocForm.LoadXml(sr.ReadToEnd())
        End Using

        XmlDocument = vxdocForm

    End Function

    ''' <summary>
    ''' Keys are compared as text, case-sensitively: only "Name", "Caption" and "HelpContextId" give
    ''' a value. A numeric index such as 1 becomes "1" and gives Nothing, and a Nothing index fails
    ''' in ToString and also gives Nothing through the handler.
    ''' </summary>
    Default Friend ReadOnly Property Properties(ByVal vvarIdx As Object) As Object
        Get
            ' Assume success
            On Error GoTo Err_Properties

            ' Properties
            ' 0 - Name
            ' 1 - Caption
            ' 2 - HelpContextId
            Select Case vvarIdx.ToString
                Case "Name"
                    Properties = mstrName
                Case "Caption"
                    Properties = mstrText
                Case "HelpContextId"
                    Properties = mintHelpContextId

                Case Else
                    Properties = Nothing
            End Select
Exit_Properties:

            Exit Property

Err_Properties:

            Resume Exit_Properties
        End Get
    End Property

    ''' <summary>
    ''' Insertion-sorts the top-level controls by TabIndex into a new collection: each control goes
    ''' before the first entry with a strictly larger TabIndex, so equal indexes keep their order.
    ''' A(2), B(0), C(2), D(1) become B, A, C, then B, D, A, C. Each control with children is asked
    ''' to sort its own collection.
    ''' </summary>
    Public Sub SortControlsUsingTabIndex()
        ' Assume success
        On Error GoTo Err_SortControlsUsingTabIndex

        Dim lngLoopCtr As Integer
        Dim vxctlLoop As XmlControl
        Dim vxctlListItem As XmlControl
        Dim strLoopKey As String
        Dim vblnAdded As Boolean
        Dim vcolNew As Collection


        ' The sorted result replaces mcolControls only when the loop finishes; an error other than
        ' 457 exits early and keeps the old order.
        vcolNew = New Collection

        ' Iterate thru all the controls
        For Each vxctlLoop In mcolControls

            strLoopKey = vxctlLoop.Name

            If vcolNew.Count = 0 Then
                ' First Item, add it
                vcolNew.Add(vxctlLoop, strLoopKey)
            Else
                vblnAdded = False
                ' Iterate thru the Controls collection newly created
                For lngLoopCtr = 1 To vcolNew.Count
                    vxctlListItem = CType(vcolNew.Item(lngLoopCtr), XmlControl)
                    ' Insert before the first encountered larger TabIndex
                    If vxctlListItem.TabIndex > vxctlLoop.TabIndex Then
                        ' Passing the position as Before inserts ahead of that entry; the loop
                        ' exits at once, so the shifted items are not revisited.
                        vcolNew.Add(vxctlLoop, strLoopKey, lngLoopCtr)
                        vblnAdded = True
                        Exit For
                    End If
                Next
                ' No entry had a larger TabIndex, so this control goes to the end, after any equal
                ' ones.
                If vblnAdded = False Then
                    ' Add at the end
                    vcolNew.Add(vxctlLoop, strLoopKey)
                End If
            End If

            ' Children are sorted by the control's own method; toolbars and status bars are never
            ' reordered.
            If vxctlLoop.Controls.Count > 0 Then
                vxctlLoop.SortControlsUsingTabIndex()
            End If
        Next

        ' Replace mcolControls with the newly ordered control collection
        mcolControls = vcolNew

Exit_SortControlsUsingTabIndex:

        Exit Sub

Err_SortControlsUsingTabIndex:

        ' A duplicate key gets "_" appended and the Add is retried, as in Parse.
        If Err.Number = 457 Then
            ' Dup key added to a collection
            strLoopKey &= "_"
            Resume
        End If
        Resume Exit_SortControlsUsingTabIndex
    End Sub

    Friend Property hWnd() As Integer
        Get
            hWnd = mintHwnd
        End Get
        Set(ByVal Value As Integer)
            mintHwnd = Value
        End Set
    End Property

    Friend ReadOnly Property IsForm() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Returns the root element name, e.g. "VBForm", the same value as Type.
    ''' </summary>
    Friend ReadOnly Property ClassName() As String
        Get
            ClassName = mstrType
        End Get
    End Property

    Friend Property GUIObjectSubType() As String
        Get
            GUIObjectSubType = mstrGuiObjectSubType
        End Get
        Set(ByVal Value As String)
            mstrGuiObjectSubType = Value
        End Set
    End Property
    ''' <summary>
    ''' Finds the named collection element under an element named after the root, anywhere in the
    ''' document, and parses each child into an XmlMenu. A menu is kept only when its Parse returns
    ''' 0 and its name is non-empty and not yet a key, so the first of several same-named menus
    ''' wins; unlike controls, no "_" suffix is added.
    ''' </summary>
    Private Sub ParseMenuCollection(ByVal xDocForm As System.Xml.XmlDocument, ByVal colName As String, ByRef col As Collection)
        If xDocForm Is Nothing Then Exit Sub
        If col Is Nothing Then Exit Sub
        Dim xMenuCollection As Xml.XmlNode
        xMenuCollection = xDocForm.SelectSingleNode("//" & mstrType & "/" & colName)

        If xMenuCollection IsNot Nothing Then
            Dim xColMenus As Xml.XmlNodeList
            xColMenus = xMenuCollection.ChildNodes
            ' Add the Controls
            If xColMenus IsNot Nothing Then


                If xColMenus.Count > 0 Then

                    Dim lngRet As Integer
                    Dim myXmlControl As XmlMenu
                    Dim node As Xml.XmlNode
                    For strIdx = 0 To xColMenus.Count - 1

                        node = xColMenus.Item(strIdx)

                        myXmlControl = New XmlMenu
                        myXmlControl.Init(Me)
                        ' A non-zero result simply skips this menu and the loop continues, unlike
                        ' the controls loop in Parse, which stops.
                        lngRet = myXmlControl.Parse(node.OuterXml)
                        If lngRet = 0 Then
                            Dim strKey As String = myXmlControl.Name
                            If Not String.IsNullOrEmpty(strKey) AndAlso Not col.Contains(strKey) Then
                                col.Add(myXmlControl, strKey)

                            End If
                        End If
                    Next

                End If
            End If
        End If

    End Sub
    ''' <summary>
    ''' Same approach as ParseMenuCollection, but builds XmlControl objects that get the form's
    ''' client offset before parsing. Used for toolbars and status bars; failed, unnamed or repeated
    ''' entries are skipped.
    ''' </summary>
    Private Sub ParseControlsCollection(ByVal xdocform As System.Xml.XmlDocument, ByVal colName As String, ByRef col As Collection)
        If xdocform Is Nothing Then Exit Sub
        If col Is Nothing Then Exit Sub
        '/VBForm/ToolBars
        Dim xNodeBars As Xml.XmlNode
        xNodeBars = xdocform.SelectSingleNode("//" & mstrType & "/" & colName)


        If xNodeBars IsNot Nothing Then
            Dim xControlNodes As Xml.XmlNodeList
            xControlNodes = xNodeBars.ChildNodes
            ' Add the Controls
            If xControlNodes IsNot Nothing Then
                If xControlNodes.Count > 0 Then
                    Dim lngRet As Integer
                    Dim myXmlControl As XmlControl
                    Dim node As Xml.XmlNode
                    For strIdx = 0 To xControlNodes.Count - 1

                        node = xControlNodes.Item(strIdx)
                        myXmlControl = New XmlControl
                        myXmlControl.FormOffset = New System.Drawing.Rectangle(ClientAreaOffsetX, ClientAreaOffsetY, 0, 0)
                        myXmlControl.Init(1, Me)
                        lngRet = myXmlControl.Parse(node.OuterXml)
                        If lngRet = 0 Then
                            Dim strKey As String = myXmlControl.Name
                            If Not String.IsNullOrEmpty(strKey) AndAlso Not col.Contains(strKey) Then
                                col.Add(myXmlControl, strKey)

                            End If
                        End If
                    Next

                End If
            End If

        End If

    End Sub
    ''' <summary>
    ''' Runs once from the main constructor, after the paths are set. Missing offsets are filled
    ''' first, then the file names are derived. For .NET source projects TabPage layouts are
    ''' recalculated, and AdjustControl then visits controls, toolbars and status bars. All
    ''' AdjustControl calls share one location stack, which each container call pushes two values
    ''' onto and pops again.
    ''' </summary>
    Private Sub Adjust()
        Dim col As New Collection
        ' Only zero offsets are replaced, so an explicit ClientAreaOffset attribute wins.
        If ClientAreaOffsetX = 0 Then
            ClientAreaOffsetX = FormClientAreaOffsetX()
        End If
        ' The Y offset depends on BorderStyle and on the menus that Parse has already collected.
        If ClientAreaOffsetY = 0 Then
            ClientAreaOffsetY = FormClientAreaOffsetY()
        End If


        ' Prefers the directory of the HTML path and falls back to that of the picture path.
        mstrFolderForGeneratedHelp = System.IO.Path.GetDirectoryName(mstrHtmlFullPath)
        If Len(mstrFolderForGeneratedHelp) = 0 Then
            mstrFolderForGeneratedHelp = System.IO.Path.GetDirectoryName(mstrPicFullPath)
        End If
        ' If the HTML path ends with a separator, its file name is empty and the picture's base
        ' name is used instead, so "pics\frm.png" gives "frm.htm".
        mstrCompHtmlFileName = System.IO.Path.GetFileName(mstrHtmlFullPath)
        If Len(mstrCompHtmlFileName) = 0 Then
            mstrCompHtmlFileName = System.IO.Path.GetFileNameWithoutExtension(mstrPicFullPath) & ".htm"
        End If
        For Each ctl As XmlControl In Controls
            ' Rearrange Tab TabPage controls location for VS.NET Page Controls and re-calc the Tab page controls locations
            Select Case SourceProjectType
                ' Exact, case-sensitive match on the source project type; other types skip the
                ' TabPage recalculation.
                Case "VB.NET", "C#", "J#", "C++"
                    RecalcVSNetPageControlAttributes(ctl)
            End Select
        Next

        For Each xmlCtl As XmlControl In Controls
            AdjustControl(1, xmlCtl, col)
        Next

        For Each xmlCtl As XmlControl In Me.ToolBars
            AdjustControl(1, xmlCtl, col)
        Next

        For Each xmlCtl As XmlControl In Me.StatusBars
            AdjustControl(1, xmlCtl, col)
        Next

    End Sub
    ''' <summary>
    ''' For every TabPage found among the descendants, the page takes its parent's Top, Left, Width
    ''' and Height. Its old Left and Top are then added to its non-TabPage descendants. With a tab
    ''' control at (10,50) sized 200x100 and a page at (4,22), the page becomes (10,50,200,100) and
    ''' a button at (8,8) on it moves to (12,30).
    ''' </summary>
    Private Sub RecalcVSNetPageControlAttributes(ByRef rxmlCtl As XmlControl)
        ' Assume success
        On Error GoTo Err_RecalcVSNetPageControlAttributes

        Dim xmlCtl As XmlControl
        ' Used to recalc the Page tab control's child TabPage
        Dim xmlTabPageParent As XmlControl
        Dim vlngTabPageLeft As Int32
        Dim vlngTabPageTop As Int32


        ' Loop thru all the controls of the top level controls
        For Each xmlCtl In rxmlCtl.Controls
            ' Non-TabPage controls are searched further down, so tab pages nested inside
            ' containers are found too.
            If xmlCtl.ClassName = "TabPage" Then
                ' Rearrange the TabPage entry becauset the .Left and .Top are set to 0
                ' For VS.NET TabPage, its Top and Left attribute must be the same of its parent TabPage
                xmlTabPageParent = CType(xmlCtl.Parent, XmlControl)
                ' Save the current TabPage position for later
                vlngTabPageLeft = xmlCtl.Left
                vlngTabPageTop = xmlCtl.Top

                ' The old position was saved first because these assignments overwrite it.
                xmlCtl.Top = xmlTabPageParent.Top
                xmlCtl.Left = xmlTabPageParent.Left
                xmlCtl.Width = xmlTabPageParent.Width
                xmlCtl.Height = xmlTabPageParent.Height

                ' Rearrange the TabPage's children controls
                RecalcVSNetPageChildrenControlsAttributes(xmlCtl, vlngTabPageLeft, vlngTabPageTop)
            Else
                RecalcVSNetPageControlAttributes(xmlCtl)
            End If
        Next xmlCtl

Exit_RecalcVSNetPageControlAttributes:
        Exit Sub

Err_RecalcVSNetPageControlAttributes:
        Resume Exit_RecalcVSNetPageControlAttributes
    End Sub


    ''' <summary>
    ''' Shifts each non-TabPage descendant by the page offset it is given, passing the same offset
    ''' to deeper levels. A nested TabPage is reset to its own parent's bounds, and only its own old
    ''' Left and Top are used for its children.
    ''' </summary>
    Private Sub RecalcVSNetPageChildrenControlsAttributes(ByRef rxmlCtl As XmlControl, _
                                ByVal vlngTabPageLeft As Int32, _
                                ByVal vlngTabPageTop As Int32)
        ' Assume success
        On Error GoTo Err_RecalcVSNetPageChildrenControlsAttributes

        Dim xmlCtl As XmlControl
        ' Used to recalc the Page tab control's child TabPage
        Dim xmlTabPageParent As XmlControl
        Dim vlngTabPageLeft2 As Int32
        Dim vlngTabPageTop2 As Int32

        For Each xmlCtl In rxmlCtl.Controls
            ' The string comparison is case-sensitive, so only ClassName "TabPage" counts as a
            ' page.
            If (xmlCtl.ClassName <> "TabPage") Then
                xmlCtl.Left = xmlCtl.Left + vlngTabPageLeft
                xmlCtl.Top = xmlCtl.Top + vlngTabPageTop
                RecalcVSNetPageChildrenControlsAttributes(xmlCtl, vlngTabPageLeft, vlngTabPageTop)
            Else
                ' Rearrange the TabPage entry becauset the .Left and .Top are set to 0
                ' For VS.NET TabPage, its Top and Left attribute must be the same of its parent TabPage

                ' Save in case we need to do offset later
                vlngTabPageLeft2 = xmlCtl.Left
                vlngTabPageTop2 = xmlCtl.Top

                xmlTabPageParent = CType(xmlCtl.Parent, XmlControl)

                xmlCtl.Top = xmlTabPageParent.Top
                xmlCtl.Left = xmlTabPageParent.Left
                xmlCtl.Width = xmlTabPageParent.Width
                xmlCtl.Height = xmlTabPageParent.Height

                ' Rearrange the TabPage's children controls
                RecalcVSNetPageChildrenControlsAttributes(xmlCtl, vlngTabPageLeft2, vlngTabPageTop2)
            End If
        Next xmlCtl

Exit_RecalcVSNetPageChildrenControlsAttributes:

        Exit Sub

Err_RecalcVSNetPageChildrenControlsAttributes:

        Resume Exit_RecalcVSNetPageChildrenControlsAttributes
    End Sub

    ''' <summary>
    ''' Gives container controls a picture path built from the component file name and the control
    ''' name, then recurses into their children. Each container pushes its Left and Top onto the
    ''' shared stack before visiting its children and pops them afterwards, so siblings see the
    ''' stack unchanged. Controls of any other class get no picture, and their children are not
    ''' visited.
    ''' </summary>
    Private Sub AdjustControl(ByVal lngLevel As Integer, ByRef rxmlCtl As XmlControl, ByRef rcolLocationShifts As Collection)

        ' Assume success
        On Error GoTo Err_AdjustControl


        Dim lngTabIdx As Integer
        Dim lngTabPageOffsetIdx As Integer
        Dim xmlCtl As XmlControl
        Dim xmlTabPage As XmlControl

        Dim strPicFileName As String
        Dim strPicFullPath As String
        Dim strCompHtmlFileName As String
        ' The picture extension here is always ".png", whatever extension the form's own picture
        ' has.
        Dim strPicFileExt As String = ".png"


        lngTabIdx = 0
        lngLevel = lngLevel + 1


        strCompHtmlFileName = System.IO.Path.GetFileNameWithoutExtension(mstrCompHtmlFileName)

        ' The picture path is built for every control, but it is assigned only in the container
        ' cases below.
        strPicFileName = GetComponentFileName(strCompHtmlFileName, rxmlCtl.Name, "") & strPicFileExt
        strPicFullPath = System.IO.Path.Combine(AppSettings.PictureFolder, strPicFileName)


        Select Case rxmlCtl.ClassName
            ' Class names are matched exactly; for example, a control whose ClassName is "ToolBar"
            ' gets no picture.
            Case "Toolbar", "GroupBox", "Frame", "PictureBox", "StatusBar"
                rxmlCtl.PicFullPath = strPicFullPath

                ' Save the control's location so we can re-calc the chidren's location
                rcolLocationShifts.Add(rxmlCtl.Left)
                rcolLocationShifts.Add(rxmlCtl.Top)
                ' Recursively adjust its children
                For Each xmlCtl In rxmlCtl.Controls
                    AdjustControl(lngLevel + 1, xmlCtl, rcolLocationShifts)
                Next
                ' Restore the location shifts collection
                rcolLocationShifts.Remove(rcolLocationShifts.Count)
                rcolLocationShifts.Remove(rcolLocationShifts.Count)

            ' Tab pages are the tab control's Controls entries; each gets its own picture, the tab
            ' control's bounds and an adjusted tab position.
            Case "TabControl"
                ' Save the control's location so we can re-calc the chidren's location
                rcolLocationShifts.Add(rxmlCtl.Left)
                rcolLocationShifts.Add(rxmlCtl.Top)

                lngTabPageOffsetIdx = 0
                For Each xmlTabPage In rxmlCtl.Controls
                    strPicFileName = GetComponentFileName(strCompHtmlFileName, xmlTabPage.Name, "") & strPicFileExt

                    strPicFullPath = System.IO.Path.Combine(AppSettings.PictureFolder, strPicFileName)
                    ' Reset child TabPages. Leave Controls to .chs control too
                    ' Note: TabPages are defined in the Control collection not children
                    xmlTabPage.PicFullPath = strPicFullPath
                    ' set the page's location to the parent Page control (tab)
                    xmlTabPage.Left = rxmlCtl.Left
                    ' The page's bounds are copied from the tab control itself.
                    xmlTabPage.Top = rxmlCtl.Top
                    xmlTabPage.Width = rxmlCtl.Width
                    xmlTabPage.Height = rxmlCtl.Height

                    ' Adjust the tab page child controls offset location if any
                    '   We have to add the parent's location shifts to all the children
                    '   as well
                    If rcolLocationShifts.Count > 2 Then
                        ' Adjust the LeftTab and TopTab values
                        xmlTabPage.TabLeft = xmlTabPage.TabLeft + CInt(rcolLocationShifts.Item(rcolLocationShifts.Count - 3))
                        xmlTabPage.TabTop = xmlTabPage.TabTop + CInt(rcolLocationShifts.Item(rcolLocationShifts.Count - 2))
                    End If

                    ' Recursively adjust its children
                    For Each xmlCtl In xmlTabPage.Controls
                        ' Page children are visited with the tab control's pair still on the
                        ' stack.
                        AdjustControl(lngLevel + 2, xmlCtl, rcolLocationShifts)
                    Next

                    lngTabPageOffsetIdx = lngTabPageOffsetIdx + 1
                Next
                rcolLocationShifts.Remove(rcolLocationShifts.Count)
                rcolLocationShifts.Remove(rcolLocationShifts.Count)

        End Select

Exit_AdjustControl:

        Exit Sub

Err_AdjustControl:
        Resume Exit_AdjustControl
    End Sub



    ''' <summary>
    ''' Four times the BorderWidth that CNonClientMetrics reports after SearchMetrics, when
    ''' BorderStyle is above 0; a width of 1 gives 4, and BorderStyle 0 or -1 gives 0.
    ''' </summary>
    Private Function FormClientAreaOffsetX() As Integer
        Dim objMetrics As CNonClientMetrics
        objMetrics = New CNonClientMetrics()
        Call objMetrics.SearchMetrics()
        If BorderStyle > 0 Then
            Dim w = objMetrics.BorderWidth
            Return w * 4 ' It looked good when using 4
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Adds up the height from GetFormNCM for the current BorderStyle, four times BorderWidth when
    ''' BorderStyle is above 0, and HeightMenus when the form has menus. For example, 23 + 4 + 20
    ''' gives 47.
    ''' </summary>
    Private Function FormClientAreaOffsetY() As Integer
        Dim objMetrics As CNonClientMetrics
        Dim lngH As Integer
        objMetrics = New CNonClientMetrics()
        Call objMetrics.SearchMetrics()
        lngH = objMetrics.GetFormNCM(BorderStyle)
        If BorderStyle > 0 Then
            Dim w = objMetrics.BorderWidth
            lngH += w * 4 ' It looked good when using 4
        End If
        If Me.Menus.Count > 0 Then
            lngH += objMetrics.HeightMenus
        End If
        Return lngH
    End Function
End Class
End Namespace
