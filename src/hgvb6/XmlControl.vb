' Reads one form control and its nested child controls from an XML fragment into a tree, and
' writes that tree back out as XML. Each node keeps a reference to its parent, a keyed collection
' of its children and a separate list of its child labels. A parent builds each child by setting
' its offsets, calling Init with itself and the next level, and then calling Parse on the child's
' element text, so Init must come before Parse. Captions, bookmarks and hotspot rectangles are
' worked out when asked for, by walking up the parent chain to the owning XmlForm or across to
' sibling labels. SortControlsUsingTabIndex and AssignControlsBookmarkNames rework an already
' parsed tree, AddXML serialises it, and Terminate takes it apart.
Imports System.Xml

Namespace hgvb6
Public Class XmlControl
    Private Const mcstrModuleName As String = "XmlControl"


    ''' <summary>
    ''' Child controls keyed by their Name, in document order until SortControlsUsingTabIndex
    ''' replaces the collection with a reordered one.
    ''' </summary>
    Private mcolControls As Collection

    ''' <summary>
    ''' Sets every string field to empty so that the later Length checks in Parse, AddXML and the
    ''' properties never meet Nothing.
    ''' </summary>
    Private Sub Class_Initialize()
        mcolControls = New Collection
        _labels = New List(Of XmlControl)
        mstrText = String.Empty
        mstrCaption = String.Empty
        mstrDescription = String.Empty
        mstrAccessibleName = String.Empty
        mstrAccessibleDescription = String.Empty
        mstrTagName = String.Empty
        mstrName = String.Empty
        mstrClassName = String.Empty
        mstrOriginalClassName = String.Empty
        mstrPicFullPath = String.Empty
        mstrHtmlBookMarkName = String.Empty
        mstrBookmark = String.Empty
        mstrParentControlName = String.Empty
        mstrControlSectionName = String.Empty
        ' An absent Visible attribute means visible; -1 marks a missing tab rectangle and tab page.
        mfVisible = True
        mintTabLeft = -1
        mintTabPageIndex = -1
    End Sub

    Public Sub New()
        MyBase.New()
        Class_Initialize()
    End Sub

    Private mstrAccessibleName As String
    Private mstrAccessibleDescription As String
    Private mstrTagName As String
    ''' <summary>
    ''' Index from the XML; AddXML writes it back only when it is greater than zero.
    ''' </summary>
    Private mintIndex As Integer
    Private mstrControlSectionName As String

    ''' <summary>
    ''' Origin of this control's container, summed down the tree: Parse gives each child this value
    ''' plus this control's own Left and Top.
    ''' </summary>
    Private mFormOffset As Drawing.Rectangle
    Friend Property FormOffset As Drawing.Rectangle
        Get
            Return mFormOffset
        End Get
        Set(value As Drawing.Rectangle)
            mFormOffset = value
        End Set
    End Property
    Private mFormClientOffset As Drawing.Rectangle
    ''' <summary>
    ''' Built like FormOffset, but summed from the parent's FormClientOffset.
    ''' </summary>
    Friend Property FormClientOffset As Drawing.Rectangle
        Get
            Return mFormClientOffset
        End Get
        Set(value As Drawing.Rectangle)
            mFormClientOffset = value
        End Set
    End Property
    Private mintLevel As Integer
    ''' <summary>
    ''' Depth in the tree, set to the parent's level plus one by Init, unless a Level attribute in
    ''' the XML overrides it.
    ''' </summary>
    Friend Property Level() As Integer
        Get
            Level = mintLevel
        End Get
        Set(ByVal vintLevel As Integer)
            mintLevel = vintLevel
        End Set
    End Property
    Private mstrControlType As String
    Friend Property ControlType() As String
        Get
            ControlType = mstrControlType
        End Get
        Set(ByVal vstrControlType As String)
            mstrControlType = vstrControlType
            ' TagName is filled from the type only when it is still empty, so an element name
            ' already read by Parse wins. TagName is what AddXML writes as the element name and
            ' what Parse uses in its child lookup.
            If mstrTagName.Length = 0 Then
                mstrTagName = vstrControlType
            End If
        End Set
    End Property
    Private mstrName As String
    Friend Property Name() As String
        Get
            Name = mstrName
        End Get
        Set(ByVal vstrName As String)
            mstrName = vstrName
        End Set
    End Property

    Private mstrText As String
    Private mstrDescription As String
    Friend Property Text() As String
        Get
            Text = mstrText
        End Get
        Set(ByVal vstrText As String)
            mstrText = vstrText
            ' Setting empty text does not clear HasCaption.
            If vstrText.Length > 0 Then
                mfHasCaption = True
            End If
        End Set
    End Property
    Private mstrCaption As String
    ''' <summary>
    ''' When no description is set, the getter copies the accessible description into the field and
    ''' keeps it, so later reads return that cached copy.
    ''' </summary>
    Friend Property Description() As String
        Get
            If String.IsNullOrEmpty(mstrDescription) Then
                mstrDescription = mstrAccessibleDescription
            End If
            Return mstrDescription
        End Get
        Set(ByVal vstrCaption As String)
            mstrDescription = vstrCaption
        End Set
    End Property
    ''' <summary>
    ''' Fallback order: trimmed caption, then accessible name, then the caption of the associated
    ''' label (which sets _viaLabel), then a name derived by ParseName. One trailing colon is
    ''' removed only when the result is longer than one character, so "City:" becomes "City" but ":"
    ''' stays. Only the caption's own text is trimmed; the fallback values are not.
    ''' </summary>
    Friend Property Caption() As String
        Get
            Dim strCaption As String = String.Empty
            If Not String.IsNullOrEmpty(mstrCaption) Then
                strCaption = Trim(mstrCaption)
            End If
            If String.IsNullOrEmpty(strCaption) Then
                strCaption = mstrAccessibleName
            End If
            If String.IsNullOrEmpty(strCaption) Then
                strCaption = GetAssociatedLabelCaption()
                If Not String.IsNullOrEmpty(strCaption) Then
                    _viaLabel = True
                End If
            End If
            If String.IsNullOrEmpty(strCaption) Then
                strCaption = ParseName()
            End If
            If Not String.IsNullOrEmpty(strCaption) AndAlso strCaption.Length > 1 AndAlso strCaption.EndsWith(":") Then
                strCaption = strCaption.Substring(0, strCaption.Length - 1)
            End If
            Return strCaption
        End Get
        Set(ByVal value As String)
            mstrCaption = value
            If Not String.IsNullOrEmpty(value) Then mfHasCaption = True
        End Set
    End Property

    ''' <summary>
    ''' An all-lowercase name, including an empty one, is returned unchanged. Otherwise leading
    ''' characters that LCase leaves unchanged (lowercase letters, digits, punctuation) are stripped
    ''' until an uppercase letter comes first, one character remains, or the rest is numeric. The
    ''' rest then goes to hgutils.Utils.SplitCamelCase. For example, "txtCity" is reduced to "City"
    ''' and "lbl2Name" to "Name" before splitting.
    ''' </summary>
    Private Function ParseName() As String
        Dim strName As String = Name
        ' StrComp with CompareMethod.Binary is case-sensitive, so this branch is taken only when
        ' lowercasing changes nothing.
        If StrComp(LCase(strName), strName, CompareMethod.Binary) = 0 Then
            'All lower case - keep the name as it is
        ElseIf Not String.IsNullOrEmpty(strName) Then
            'Strip the lower case prefix
            Do While strName.Length > 1 And Not IsNumeric(strName) And StrComp(LCase(Mid(strName, 1, 1)), Mid(strName, 1, 1), CompareMethod.Binary) = 0
                strName = Mid(strName, 2)
            Loop
            strName = hgutils.Utils.SplitCamelCase(strName)
        End If
        Return strName
    End Function

    Private mintHelpContextId As Integer
    Friend Property HelpContextId() As Integer
        Get
            HelpContextId = mintHelpContextId
        End Get
        Set(ByVal vintHelpContextId As Integer)
            mintHelpContextId = vintHelpContextId
        End Set
    End Property


    Friend Property Top() As Integer
        Get
            Top = mintTop
        End Get
        Set(ByVal vintTop As Integer)
            mintTop = vintTop
        End Set
    End Property
    Friend Property Left() As Integer
        Get
            Left = mintLeft
        End Get
        Set(ByVal vintLeft As Integer)
            mintLeft = vintLeft
        End Set
    End Property
    Friend Property Width() As Integer
        Get
            Width = mintWidth
        End Get
        Set(ByVal vintWidth As Integer)
            mintWidth = vintWidth
        End Set
    End Property
    Friend Property Height() As Integer
        Get
            Height = mintHeight
        End Get
        Set(ByVal vintHeight As Integer)
            mintHeight = vintHeight
        End Set
    End Property
    ''' <summary>
    ''' Recurses up through parent controls until an XmlForm supplies the value. Intermediate
    ''' controls add nothing, so any nested control gets the form's offset. If the parent chain
    ''' cannot be followed (for example, the parent is Nothing after Terminate), the exception is
    ''' swallowed and the result is 0.
    ''' </summary>
    Friend ReadOnly Property ClientAreaOffsetX As Integer
        Get
            Dim retVal As Integer = 0

            Try
                If Me.ParentObjectIsForm() Then
                    retVal = DirectCast(mobjParent, XmlForm).ClientAreaOffsetX
                Else
                    retVal = DirectCast(mobjParent, XmlControl).ClientAreaOffsetX
                End If
            Catch ex As Exception
            End Try

            Return retVal
        End Get
    End Property
    ''' <summary>
    ''' Vertical counterpart of ClientAreaOffsetX, with the same recursion and the same fallback to
    ''' 0.
    ''' </summary>
    Friend ReadOnly Property ClientAreaOffsetY As Integer
        Get
            Dim retVal As Integer = 0

            Try
                If Me.ParentObjectIsForm() Then
                    retVal = DirectCast(mobjParent, XmlForm).ClientAreaOffsetY
                Else
                    retVal = DirectCast(mobjParent, XmlControl).ClientAreaOffsetY
                End If
            Catch ex As Exception
            End Try

            Return retVal
        End Get
    End Property

    ''' <summary>
    ''' Fixed shift that HotSpotLeft adds only for controls placed directly on a form when
    ''' HelpGenUtils.HostIsWindowsVista is true.
    ''' </summary>
    Private ReadOnly Property vistaLeftShift() As Integer
        Get
            vistaLeftShift = -11
        End Get
    End Property

    Private ReadOnly Property vistaTopShift() As Integer
        Get
            vistaTopShift = -11
        End Get
    End Property

    ''' <summary>
    ''' Horizontal start of the control's hotspot. It normally adds the form's client offset to
    ''' Left. If the relevant container has a picture path, the offset is dropped and Left is used
    ''' as is. For example, with a client offset of 8 and Left 100 the result is 108, or 100 when
    ''' the parent has a picture. The parameter is ByVal, so forcing it to True affects only this
    ''' call.
    ''' </summary>
    Private ReadOnly Property HotSpotLeft(Optional ByVal vfNoClientAreaOffset As Boolean = False) As Integer
        Get
            Dim retVal As Integer
            If Not Me.ParentObjectIsForm Then
                Dim objXmlControl As XmlControl = Nothing
                Try
                    objXmlControl = Parent
                    ' A tab page has its tab control's rectangle, measured in the tab control's
                    ' container, so the picture that counts is that container's.
                    If mintTabPageIndex > -1 AndAlso Not objXmlControl.ParentObjectIsForm Then objXmlControl = objXmlControl.Parent
                    If Not String.IsNullOrEmpty(objXmlControl.PicFullPath) Then
                        vfNoClientAreaOffset = True
                    End If
                Catch ex As Exception
                End Try
            End If
            If Not vfNoClientAreaOffset Then
                retVal = ClientAreaOffsetX + mintLeft
            Else
                retVal = mintLeft
            End If

            If HelpGenUtils.HostIsWindowsVista And Me.ParentObjectIsForm Then
                retVal += vistaLeftShift
            End If
            Return retVal

        End Get
    End Property

    ''' <summary>
    ''' Vertical counterpart of HotSpotLeft: the same picture and tab-page rules, applied to Top and
    ''' the Y client offset, plus the vertical shift for controls directly on a form.
    ''' </summary>
    Private ReadOnly Property HotSpotTop(Optional ByVal vfNoClientAreaOffset As Boolean = False) As Integer
        Get


            Dim retVal As Integer
            If Not Me.ParentObjectIsForm Then
                Dim objXmlControl As XmlControl = Nothing
                Try
                    objXmlControl = Parent
                    If mintTabPageIndex > -1 AndAlso Not objXmlControl.ParentObjectIsForm Then objXmlControl = objXmlControl.Parent
                    If Not String.IsNullOrEmpty(objXmlControl.PicFullPath) Then
                        vfNoClientAreaOffset = True
                    End If
                Catch ex As Exception
                End Try
            End If
            If Not vfNoClientAreaOffset Then
                retVal = ClientAreaOffsetY + mintTop
            Else
                retVal = mintTop
            End If

            If HelpGenUtils.HostIsWindowsVista And Me.ParentObjectIsForm Then
                retVal += vistaTopShift
            End If
            Return retVal

        End Get
    End Property
    ''' <summary>
    ''' Adds Width to the computed left edge, so both edges share the same offset rule. For example,
    ''' left 108 and width 80 give 188.
    ''' </summary>
    Private ReadOnly Property HotSpotRight(Optional ByVal vfNoClientAreaOffset As Boolean = False) As Integer
        Get
            Return HotSpotLeft(vfNoClientAreaOffset) + mintWidth
        End Get
    End Property

    Private ReadOnly Property HotSpotBottom(Optional ByVal vfNoClientAreaOffset As Boolean = False) As Integer
        Get
            Return HotSpotTop(vfNoClientAreaOffset) + mintHeight
        End Get
    End Property
    ''' <summary>
    ''' Defaults to 0. AddXML writes any value above -1, so a tab index of 0 is still written out.
    ''' </summary>
    Private mintTabIndex As Integer
    Friend Property TabIndex() As Integer
        Get
            TabIndex = mintTabIndex
        End Get
        Set(ByVal vintTabIndex As Integer)
            mintTabIndex = vintTabIndex
        End Set
    End Property
    ''' <summary>
    ''' True by default. AddXML writes the Visible attribute only when this is False.
    ''' </summary>
    Private mfVisible As Boolean
    Private ReadOnly Property Visible() As Boolean
        Get
            Visible = mfVisible
        End Get
    End Property
    Private mstrParentControlName As String
    Friend Property ParentControlName() As String
        Get
            ParentControlName = mstrParentControlName
        End Get
        Set(ByVal vstrParentControlName As String)
            mstrParentControlName = vstrParentControlName
        End Set
    End Property
    ''' <summary>
    ''' Must run before Parse on a child, because the hotspot, caption and label lookups all go
    ''' through the parent stored here. The parent is either an XmlForm or an XmlControl, which is
    ''' why it is typed as Object.
    ''' </summary>
    Public Sub Init(ByVal vlngLevel As Integer, ByRef robjParent As Object)
        mintLevel = vlngLevel
        mobjParent = robjParent
    End Sub
    Private mfTerminated As Boolean
    ''' <summary>
    ''' The flag makes repeated calls do nothing. Children are terminated from last to first before
    ''' the collections are dropped, and On Error Resume Next lets the teardown continue past a
    ''' failing child. Afterwards, Controls, Labels and Parent all return Nothing.
    ''' </summary>
    Public Sub Terminate()
        On Error Resume Next
        If mfTerminated = False Then

            mobjParent = Nothing
            Dim ctl As XmlControl
            If Not mcolControls Is Nothing Then
                For i As Integer = mcolControls.Count To 1 Step -1
                    ctl = mcolControls.Item(i)
                    ctl.Terminate()
                    ctl = Nothing
                Next
            End If

            mcolControls = Nothing
            _labels = Nothing

            mfTerminated = True
        End If
    End Sub

    ''' <summary>
    ''' Returns the live collection, so callers that add or remove items change this control's
    ''' children directly.
    ''' </summary>
    Friend ReadOnly Property Controls() As Collection
        Get
            Return mcolControls
        End Get
    End Property

    ''' <summary>
    ''' The child controls whose type is "Label", in document order. They are the same objects as in
    ''' mcolControls, and sibling controls search this list for their associated label.
    ''' </summary>
    Private _labels As List(Of XmlControl)

    Friend ReadOnly Property Labels() As List(Of XmlControl)
        Get
            Return _labels
        End Get
    End Property
    ''' <summary>
    ''' Returns 0 on success or the number of the first error raised, including errors from
    ''' malformed XML, a missing root element or a failing child. The fragment's first node must be
    ''' the control element. A missing Name gets a generated "seconds_tabindex" value. Children are
    ''' keyed by Name, so a duplicate child name raises an error that stops parsing; the children
    ''' added before it stay in the collection.
    ''' </summary>
    Public Function Parse(ByVal XMLStr As String) As Integer

10:     On Error GoTo ErrHandler


        Dim vstrArray As String()
        Dim objControl As XmlControl
        Dim objControlNode As XmlNode
        Dim i As Integer
        Dim lngErrNum As Integer
        Dim vstrPicFullPath As String
        Dim vstrSize As String
        Dim vstrLocation As String
        Dim vstrTabPageTab As String
        Dim vstrVisible As String
        Dim vstrIndex As String
        Dim vstrTabPageIndex As String
        Parse = 0

        'Load xml string
        Dim objdom As New Xml.XmlDocument
        ' With no resolver, the document loader does not fetch any external resources referenced
        ' by the fragment.
        objdom.XmlResolver = Nothing
        ' Malformed text throws here, and the handler turns the exception into a nonzero return
        ' value.
        objdom.LoadXml(XMLStr)

        'Get the control Node
        Dim objControlFeatureNode As XmlNode
60:     objControlFeatureNode = objdom.FirstChild
70:     mstrTagName = objControlFeatureNode.Name
80:     mstrControlType = objControlFeatureNode.LocalName
90:     mstrName = GetXmlAttributeValue(objControlFeatureNode.Attributes("Name"))
100:    mstrHtmlBookMarkName = GetXmlAttributeValue(objControlFeatureNode.Attributes("BookmarkName"))
        ' Kept as read. When it is empty, AddXML later fills it from GetBookmarkName and stores
        ' the result.
        mstrBookmark = hgutils.Utils.GetXmlAttributeValue(objControlFeatureNode.Attributes("Bookmark"))
110:    mstrDescription = GetXmlAttributeValue(objControlFeatureNode.Attributes("Description"))
120:    mstrCaption = GetXmlAttributeValue(objControlFeatureNode.Attributes("Text"))
130:    If String.IsNullOrEmpty(mstrCaption) Then
140:        mstrCaption = GetXmlAttributeValue(objControlFeatureNode.Attributes("Caption"))
150:    End If
160:    mstrClassName = GetXmlAttributeValue(objControlFeatureNode.Attributes("ClassName"))
170:    mstrOriginalClassName = GetXmlAttributeValue(objControlFeatureNode.Attributes("OriginalClassName"))

180:    vstrPicFullPath = GetXmlAttributeValue(objControlFeatureNode.Attributes("PicFullPath"))

190:    If vstrPicFullPath.Length = 0 Then


200:        vstrPicFullPath = GetXmlAttributeValue(objControlFeatureNode.Attributes("PicFileName"))

210:        If Len(vstrPicFullPath) > 0 Then
270:            vstrPicFullPath = System.IO.Path.Combine(AppSettings.PictureFolder, IO.Path.GetFileName(vstrPicFullPath))
310:        End If

320:    End If
330:    mstrPicFullPath = vstrPicFullPath

340:    mintHelpContextId = ToInteger(GetXmlAttributeValue(objControlFeatureNode.Attributes("HelpContextId")))
350:    If mstrCaption.Length > 0 Then mfHasCaption = True
        'Parse Width/Height property
360:    vstrSize = GetXmlAttributeValue(objControlFeatureNode.Attributes("Size"))
370:    If vstrSize.Length > 0 Then
            'Yes - it has been defined
380:        vstrArray = Split(vstrSize, ",")
            ' Size must be exactly "width,height". For example, "120, 24" gives Width 120 and
            ' Height 24, while "120" or "1,2,3" leave both at their previous values.
            If UBound(vstrArray) = 1 Then
390:            mintWidth = ToInteger(vstrArray(0).Trim())
400:            mintHeight = ToInteger(vstrArray(1).Trim())
410:        End If
        End If

        'Parse Left/Top property
420:    vstrLocation = GetXmlAttributeValue(objControlFeatureNode.Attributes("Location"))
430:    If vstrLocation.Length > 0 Then
            'Yes - it has been defined
440:        vstrArray = Split(vstrLocation, ",")
            ' Location is read as "left,top". It must come before the child loop, because each
            ' child's FormOffset is built from these values.
            If UBound(vstrArray) = 1 Then
450:            mintLeft = ToInteger(vstrArray(0).Trim())
460:            mintTop = ToInteger(vstrArray(1).Trim())
            End If
470:    End If

        'Parse Tab Left property
480:    vstrTabPageTab = GetXmlAttributeValue(objControlFeatureNode.Attributes("TabPageTab"))
490:    If vstrTabPageTab.Length > 0 Then
            'Yes - it has been defined
500:        vstrArray = Split(vstrTabPageTab, ",")
            ' TabPageTab needs exactly four parts: left, top, width and height. Otherwise TabLeft
            ' stays at -1, and Properties("TabPageTab") then returns an empty string.
            If UBound(vstrArray) = 3 Then
510:            mintTabLeft = ToInteger(vstrArray(0).Trim())
520:            mintTabTop = ToInteger(vstrArray(1).Trim())
530:            mintTabWidth = ToInteger(vstrArray(2).Trim())
540:            mintTabHeight = ToInteger(vstrArray(3).Trim())
            End If
550:    End If

        'Parse Level property
560:    If objControlFeatureNode.Attributes("Level") IsNot Nothing Then mintLevel = ToInteger(GetXmlAttributeValue(objControlFeatureNode.Attributes("Level")))

570:    mintTabIndex = ToInteger(GetXmlAttributeValue(objControlFeatureNode.Attributes("TabIndex")))

        'Add default name if not explicitly defined
580:    If mstrName.Length = 0 Then
            'Name not defined, so create default name - time + tab index
590:        mstrName = DateTime.Now.TimeOfDay.TotalSeconds & "_" & mintTabIndex
600:    End If

        'Parse Visible property
610:    vstrVisible = GetXmlAttributeValue(objControlFeatureNode.Attributes("Visible"))
620:    If vstrVisible.Length > 0 Then
630:        mfVisible = ToBoolean(vstrVisible)
640:    End If

650:    vstrIndex = GetXmlAttributeValue(objControlFeatureNode.Attributes("Index"))
660:    If vstrIndex.Length > 0 Then
670:        mintIndex = ToInteger(vstrIndex)
680:    End If

        'Parse TabPageIndex property
        vstrTabPageIndex = GetXmlAttributeValue(objControlFeatureNode.Attributes("TabPageIndex"))
        ' A value of -1 means the control is not a tab page. The hotspot properties test for
        ' values above -1 to decide whether to look one container further up for a picture.
        If vstrTabPageIndex.Length > 0 Then
            mintTabPageIndex = ToInteger(vstrTabPageIndex)
        Else
            mintTabPageIndex = -1
        End If

        'Parse ControlSection Name
700:    mstrControlSectionName = GetXmlAttributeValue(objControlFeatureNode.Attributes("SectionName"))

        'Parse Parent Control Name
710:    mstrParentControlName = GetXmlAttributeValue(objControlFeatureNode.Attributes("ParentControlName"))

        Dim objControlsNode As XmlNode
        Dim objChildControlNodes As XmlNodeList

880:    objControlsNode = objdom.SelectSingleNode("//" & mstrTagName & "/Controls")
        ' Children sit under a "Controls" element, or under "MenuItems" when there is none. Only
        ' the first element matching the XPath is used.
        If objControlsNode Is Nothing Then
            objControlsNode = objdom.SelectSingleNode("//" & mstrTagName & "/MenuItems")
        End If
890:    If Not objControlsNode Is Nothing Then
            'Control node found
            'Step through child nodes - "Control"
900:        objChildControlNodes = objControlsNode.ChildNodes
910:        If Not objChildControlNodes Is Nothing Then
920:            If objChildControlNodes.Count > 0 Then
930:                For i = 0 To objChildControlNodes.Count - 1
940:                    objControlNode = objChildControlNodes.Item(i)
                        'Create a new control object
950:                    objControl = New XmlControl
                        ' Offsets build up down the tree. For example, a parent with FormOffset
                        ' (10,20), Left 5 and Top 7 gives its child FormOffset (15,27).
                        objControl.FormOffset = New Drawing.Rectangle(FormOffset.Left + Left, FormOffset.Top + Top, 0, 0)
                        objControl.FormClientOffset = New Drawing.Rectangle(FormClientOffset.Left + Left, FormClientOffset.Top + Top, 0, 0)

                        'Initialize the XmlControl
960:                    objControl.Init(mintLevel + 1, Me)
970:                    lngErrNum = objControl.Parse(objControlNode.OuterXml)

980:                    If lngErrNum <> 0 Then
                            ' The first failing child's error number becomes this control's
                            ' result, and the remaining siblings are not parsed.
                            Parse = lngErrNum
1040:                       Exit For
1060:                   Else
                            'The parsed control information is 
                            'added to our control collection
1070:                       mcolControls.Add(objControl, objControl.Name)

                            ' Labels are also added to the separate label list, which siblings
                            ' search in GetAssociatedLabel.
                            If objControl.ControlType = "Label" Then
                                _labels.Add(objControl)
                            End If

1080:                   End If

1090:               Next i
1100:           End If
1110:       End If
1120:   End If

        ' Leaves before the handler, keeping the return value set at the start (0) when nothing
        ' failed.
        Exit Function

' Stores the error number as the result. The Resume that follows clears the error state before the
' function returns.
ErrHandler:

1180:   Parse = Err.Number

1200:   Resume LeaveFunction

LeaveFunction:

    End Function
    ''' <summary>
    ''' Writes the element named after TagName. Caption and Description go through their getters, so
    ''' fallback values are written out. A bookmark derived here is also stored in the field.
    ''' Optional attributes are written only when they differ from their defaults, and children are
    ''' written recursively inside a "Controls" element.
    ''' </summary>
    Friend Sub AddXML(ByRef xmlTextWriter As System.Xml.XmlTextWriter)
        Dim objControl As XmlControl
        With xmlTextWriter
            .WriteStartElement(mstrTagName) 'Starts <Control>

            .WriteAttributeString("Name", Name)
            .WriteAttributeString("Caption", Caption)
            If String.IsNullOrEmpty(mstrBookmark) Then
                mstrBookmark = GetBookmarkName()
            End If

            .WriteAttributeString("Bookmark", mstrBookmark)
            .WriteAttributeString("Description", Description)
            If ClassName.Length > 0 Then
                .WriteAttributeString("ClassName", ClassName)
            End If
            ' ClassName falls back to the tag name, so the original class name is written only
            ' when it differs from that effective name.
            If OriginalClassName.Length > 0 AndAlso ClassName <> OriginalClassName Then
                .WriteAttributeString("OriginalClassName", OriginalClassName)
            End If
            If mintTabIndex > -1 Then
                .WriteAttributeString("TabIndex", mintTabIndex)
            End If
            If mintIndex > 0 Then
                .WriteAttributeString("Index", mintIndex)
            End If
            If mintHelpContextId > 0 Then
                .WriteAttributeString("HelpContextId", mintHelpContextId)
            End If

            If mstrPicFullPath.Length > 0 Then
                ' Writes the picture folder name plus the file name. Parse resolves PicFileName
                ' back to a full path by joining AppSettings.PictureFolder with that file name.
                .WriteAttributeString("PicFileName", System.IO.Path.Combine(AppSettings.PictureFolderName, IO.Path.GetFileName(mstrPicFullPath)))
            End If

            If mfVisible = False Then
                ' The Boolean is converted to its string form, so the attribute reads "False".
                .WriteAttributeString("Visible", mfVisible)
            End If

            ' CStr turns a Nothing result from Properties into an empty string, so a failed lookup
            ' just skips the attribute. HotSpot is computed output only; Parse takes positions
            ' from Location and Size.
            If CStr(Properties("HotSpot")).Length > 0 Then
                .WriteAttributeString("HotSpot", CStr(Properties("HotSpot")))
            End If

            If CStr(Properties("TabPageTab")).Length > 0 Then
                .WriteAttributeString("TabPageTab", CStr(Properties("TabPageTab")))
            End If

            If mstrParentControlName.Length > 0 Then
                .WriteAttributeString("ParentControlName", mstrParentControlName)
            End If

            If mintTabPageIndex > -1 Then
                .WriteAttributeString("TabPageIndex", mintTabPageIndex)
            End If

            If mstrHtmlBookMarkName.Length > 0 AndAlso mstrHtmlBookMarkName <> mstrName Then
                .WriteAttributeString("BookmarkName", mstrHtmlBookMarkName)
            End If

            ' Each child writes its own element, including its own descendants, between these
            ' tags.
            If mcolControls.Count > 0 Then
                .WriteStartElement("Controls") 'Start <Controls>
                For Each objControl In mcolControls
                    objControl.AddXML(xmlTextWriter)
                Next
                .WriteEndElement() 'Ends </Controls>
            End If

            .WriteEndElement() 'Ends </Control>

        End With
    End Sub
    Private mfHasCaption As Boolean
    Friend Property HasCaption() As Boolean
        Get
            HasCaption = mfHasCaption
        End Get
        Set(ByVal value As Boolean)
            mfHasCaption = value
        End Set
    End Property

    Private mintHandle As Integer
    Friend Property Handle() As Integer
        Get
            Handle = mintHandle
        End Get
        Set(ByVal vintHandle As Integer)
            mintHandle = vintHandle
        End Set
    End Property
    ''' <summary>
    ''' Either the owning XmlForm or the containing XmlControl, as passed to Init, or Nothing after
    ''' Terminate.
    ''' </summary>
    Friend ReadOnly Property Parent() As Object
        Get
            Parent = mobjParent
        End Get
    End Property
    ''' <summary>
    ''' String-keyed lookup of fields and derived values. Unknown keys return Nothing. Any error
    ''' inside jumps to the handler, which returns without assigning a value, so the result is also
    ''' Nothing.
    ''' </summary>
    Friend ReadOnly Property Properties(ByVal vvarIdx As Object) As Object
        Get
            On Error GoTo ErrHandler
            Select Case vvarIdx.ToString
                Case "Name"
                    Properties = mstrName
                Case "BookmarkName"
                    Properties = mstrHtmlBookMarkName
                Case "Bookmark"
                    Properties = mstrBookmark
                Case "Text"
                    Properties = mstrText
                Case "Width"
                    Properties = mintWidth
                Case "Height"
                    Properties = mintHeight
                Case "Top"
                    Properties = mintTop
                Case "Left"
                    Properties = mintLeft
                Case "TabIndex"
                    Properties = mintTabIndex
                Case "Visible"
                    Properties = mfVisible
                Case "Index"
                    Properties = mintIndex
                Case "HelpContextId"
                    Properties = mintHelpContextId
                Case "ClassName"
                    Properties = mstrClassName
                Case "OriginalClassName"
                    Properties = mstrOriginalClassName


                Case "TabPageTab"

                    ' The -1 sentinel set at construction means no tab rectangle was parsed.
                    ' Otherwise the result looks like "10,0,60,20".
                    If mintTabLeft > -1 Then
                        Properties = mintTabLeft & "," & mintTabTop & "," & mintTabWidth & "," & mintTabHeight
                    Else
                        Properties = ""
                    End If


                Case "HotSpot"

                    ' Builds "left,top,right,bottom" in form-client coordinates. For example, with
                    ' Left 100, Top 40, Width 80, Height 20, a client offset of (8,30), no
                    ' container picture and no shift, the result is "108,70,188,90".
                    If mintLeft > -1 Then
                        Properties = HotSpotLeft & "," & HotSpotTop() & "," & HotSpotRight() & "," & HotSpotBottom()
                    Else
                        Properties = ""
                    End If


                Case Else
                    Properties = Nothing
            End Select

LeaveFunction:
            Exit Property

ErrHandler:
            Resume LeaveFunction
        End Get
    End Property

    ''' <summary>
    ''' Falls back to the XML element name when no ClassName attribute was given.
    ''' </summary>
    Friend ReadOnly Property ClassName() As String
        Get
            If mstrClassName.Length > 0 Then
                Return mstrClassName
            Else
                Return mstrTagName
            End If
        End Get
    End Property

    Private mstrClassName As String

    Private mstrOriginalClassName As String

    Friend ReadOnly Property OriginalClassName() As String
        Get
            Return mstrOriginalClassName
        End Get
    End Property
    Private mstrPicFullPath As String
    ''' <summary>
    ''' Returns the same stored path as PicFullPath.
    ''' </summary>
    Friend ReadOnly Property PicLocalPath() As String
        Get
            Return mstrPicFullPath
        End Get
    End Property

    Friend Property PicFullPath() As String
        Get
            PicFullPath = mstrPicFullPath
        End Get
        Set(ByVal value As String)
            mstrPicFullPath = value
        End Set
    End Property
    Private mobjParent As Object
    Private mintWidth As Integer

    Private mintHeight As Integer

    Private mintTop As Integer

    Private mintLeft As Integer


    ''' <summary>
    ''' Insertion sort into a new collection. Each control goes before the first control with a
    ''' strictly greater tab index, so equal tab indexes keep their original order; for example, tab
    ''' indexes 2,0,1 come out as 0,1,2. Each child's own children are sorted recursively. The
    ''' result replaces mcolControls only at the end, so an error leaves the old order in place. The
    ''' label list is not reordered.
    ''' </summary>
    Public Sub SortControlsUsingTabIndex()
        On Error GoTo LocalErrHandler

        Dim tmpCollection As New Collection

        Dim i As Integer
        Dim fSortActionOccurred As Boolean

        Dim ctlA As XmlControl
        Dim ctlB As XmlControl
        For Each ctlA In mcolControls

            If tmpCollection.Count = 0 Then
                'Add the first control
                tmpCollection.Add(ctlA, ctlA.Name)
            Else
                fSortActionOccurred = False

                For i = 1 To tmpCollection.Count
                    ctlB = tmpCollection.Item(i)
                    If ctlB.TabIndex > ctlA.TabIndex Then
                        ' Collection.Add with a Before position inserts at index i, shifting the
                        ' greater elements back.
                        tmpCollection.Add(ctlA, ctlA.Name, i)
                        fSortActionOccurred = True
                        Exit For
                    End If
                Next

                If fSortActionOccurred = False Then
                    tmpCollection.Add(ctlA, ctlA.Name)
                End If

            End If

            If ctlA.Controls.Count > 0 Then
                ctlA.SortControlsUsingTabIndex()
            End If
        Next

        'Assign result back to original collection
        mcolControls = tmpCollection

LeaveFunction:

        Exit Sub

LocalErrHandler:

        Resume LeaveFunction
    End Sub

    Private mintTabLeft As Integer
    Friend Property TabLeft() As Integer
        Get
            Return mintTabLeft
        End Get
        Set(ByVal value As Integer)
            mintTabLeft = value
        End Set
    End Property
    Private mintTabTop As Integer
    Friend Property TabTop() As Integer
        Get
            Return mintTabTop
        End Get
        Set(ByVal value As Integer)
            mintTabTop = value
        End Set
    End Property
    Private mintTabWidth As Integer
    Friend ReadOnly Property TabWidth() As Integer
        Get
            Return mintTabWidth
        End Get
    End Property
    Private mintTabHeight As Integer
    Friend ReadOnly Property TabHeight() As Integer
        Get
            Return mintTabHeight
        End Get
    End Property
    ''' <summary>
    ''' Unlike HotSpotLeft, the tab rectangle always adds the client offset, with no picture check
    ''' and no shift.
    ''' </summary>
    Friend ReadOnly Property TabHotSpotLeft() As Integer
        Get
            Return ClientAreaOffsetX + mintTabLeft
        End Get
    End Property
    Friend ReadOnly Property TabHotSpotTop() As Integer
        Get
            Return ClientAreaOffsetY + mintTabTop
        End Get
    End Property
    Friend ReadOnly Property TabHotSpotRight() As Integer
        Get
            Return TabHotSpotLeft() + mintTabWidth
        End Get
    End Property
    Friend ReadOnly Property TabHotSpotBottom() As Integer
        Get
            Return TabHotSpotTop() + mintTabHeight
        End Get
    End Property
    ''' <summary>
    ''' Exact, case-sensitive comparison against the element name read from the XML.
    ''' </summary>
    Friend ReadOnly Property IsTabPage() As Boolean
        Get
            IsTabPage = mstrTagName = "TabPage"
        End Get
    End Property
    Friend ReadOnly Property IsTabControl() As Boolean
        Get
            IsTabControl = mstrTagName = "TabControl"
        End Get
    End Property
    Friend ReadOnly Property IsSubFormOrSubReport() As Boolean
        Get
            IsSubFormOrSubReport = mstrTagName = "Subform" Or mstrTagName = "Subreport"
        End Get
    End Property
    ''' <summary>
    ''' Compares the runtime type name as a string. A Nothing parent gives "Nothing", so the result
    ''' is False.
    ''' </summary>
    Friend ReadOnly Property ParentObjectIsForm() As Boolean
        Get
            Try
                Return (TypeName(mobjParent) = "XmlForm")
            Catch ex As Exception
            End Try
            Return False
        End Get
    End Property
    Friend ReadOnly Property IsForm() As Boolean
        Get
            Return False
        End Get
    End Property
    Private mintTabPageIndex As Integer
    Friend ReadOnly Property TabPageIndex() As Integer
        Get
            TabPageIndex = mintTabPageIndex
        End Get

    End Property

    Private mstrHtmlBookMarkName As String
    ''' <summary>
    ''' Falls back to Name when empty. Otherwise spaces are replaced with underscores, so "First
    ''' Name" becomes "First_Name".
    ''' </summary>
    Friend Property HtmlBookMarkName() As String
        Get
            If mstrHtmlBookMarkName.Length = 0 Then
                Return mstrName
            Else
                Return Replace(mstrHtmlBookMarkName, " ", "_")
            End If
        End Get
        Set(ByVal value As String)
            mstrHtmlBookMarkName = value
        End Set
    End Property
    Private mstrBookmark As String
    Friend ReadOnly Property Bookmark() As String
        Get
            Return mstrBookmark
        End Get
    End Property
    ''' <summary>
    ''' Same choice as HtmlBookMarkName, but returns the stored value without replacing spaces.
    ''' </summary>
    Friend ReadOnly Property UniqueNameWithinXmlForm() As String
        Get
            If mstrHtmlBookMarkName.Length > 0 Then
                Return mstrHtmlBookMarkName
            Else
                Return mstrName
            End If
        End Get
    End Property

    ''' <summary>
    ''' Indexing a Collection by a key it does not hold throws, and the exception is caught and
    ''' returned as False. Items are added with the item equal to the key, so a present key compares
    ''' equal.
    ''' </summary>
    Friend ReadOnly Property BmkDefined(ByVal vstrBmkName As String, ByVal rcol As Collection) As Boolean
        Get
            Try
                BmkDefined = CStr(rcol(vstrBmkName)) = vstrBmkName
            Catch ex As Exception
                BmkDefined = False
            End Try

        End Get
    End Property
    Private _associatedLabel As XmlControl
    Private _searchOfAssociatedLabelIsExecuted As Boolean
    Private _viaLabel As Boolean
    ''' <summary>
    ''' Searched once and cached, including a result of Nothing. GetAssociatedLabel sets the flag
    ''' before searching, so a search that throws is not retried either.
    ''' </summary>
    Friend ReadOnly Property AssociatedLabel() As XmlControl
        Get
            If Not _searchOfAssociatedLabelIsExecuted Then
                Try
                    _associatedLabel = GetAssociatedLabel()
                Catch ex As Exception

                End Try

            End If
            Return _associatedLabel
        End Get
    End Property
    ''' <summary>
    ''' Tries the bare name first, then the name followed by 1 to 1000. For example, if "txtCity" is
    ''' taken the result is "txtCity1". If every candidate is taken, the result is an empty string.
    ''' </summary>
    Private Function GetBmkName(ByRef rctl As XmlControl, ByRef rcol As Collection) As String

        GetBmkName = String.Empty
        Dim strBmk As String = String.Empty

        strBmk = rctl.Name
        If BmkDefined(strBmk, rcol) = False Then
            GetBmkName = strBmk
        Else
            For i As Integer = 1 To 1000
                strBmk = rctl.Name & i
                If BmkDefined(strBmk, rcol) = False Then
                    GetBmkName = strBmk
                    Exit Function
                End If
            Next
        End If
    End Function

    ''' <summary>
    ''' Walks the tree depth first, naming each control before its children. All names go into one
    ''' shared collection, so each name is unique across the whole tree, not just among siblings.
    ''' </summary>
    Public Sub AssignControlsBookmarkNames(ByRef rcolControls As Collection, ByRef rcolTest As Collection)
        Dim ctl As XmlControl
        Dim strBmkName As String
        For Each ctl In rcolControls
            strBmkName = GetBmkName(ctl, rcolTest)
            ctl.HtmlBookMarkName = strBmkName
            rcolTest.Add(strBmkName, strBmkName)
            ctl.AssignControlsBookmarkNames(ctl.Controls, rcolTest)
        Next

    End Sub

    ''' <summary>
    ''' Prefers the associated label's name, so an input control shares its label's bookmark.
    ''' </summary>
    Private Function GetBookmarkName() As String
        Dim strBookmark As String = String.Empty
        If Me.AssociatedLabel IsNot Nothing Then
            strBookmark = Me.AssociatedLabel.Name
        Else
            strBookmark = Name
        End If
        Return strBookmark
    End Function

    ''' <summary>
    ''' Reads the label's own Caption. A label's type is never in the accepted list, so its own
    ''' label search returns Nothing at once and this does not recurse further.
    ''' </summary>
    Private Function GetAssociatedLabelCaption() As String
        Dim label As String = String.Empty
        If Me.AssociatedLabel IsNot Nothing Then
            label = Me.AssociatedLabel.Caption
        End If
        Return label
    End Function

    ''' <summary>
    ''' Only the listed input types look for a label. Candidates are the sibling labels of the same
    ''' parent, tried in list order, and the first that qualifies wins. A label qualifies when it
    ''' starts left of or above the control, and the smallest rectangle covering both meets no other
    ''' sibling. For example, a label at (10,10,50,20) and a text box at (70,10,100,20) give the
    ''' union (10,10,160,20). A button at x=200 lies outside that union and does not block the
    ''' label.
    ''' </summary>
    Private Function GetAssociatedLabel() As XmlControl

        _searchOfAssociatedLabelIsExecuted = True

        Dim unionrect As System.Drawing.Rectangle
        Dim currLabel As XmlControl = Nothing

        Select Case ControlType
            Case "TextBox", "ListBox", "CheckedListBox", "ComboBox", "ListView", "TreeView", "DateTimePicker", "MonthCalendar", "DomainUpDown", "NumberUpDown", "TrackBar", "ProgressBar", "RichTextBox", "CrystalReportViewer"
                'Cool
            Case Else
                Return Nothing
        End Select

        Dim lstLabels As System.Collections.Generic.List(Of XmlControl) = Nothing
        Dim colControls As Collection = Nothing

        'Establish collection of labels and controls
        If TypeOf Parent Is XmlForm Then
            ' The parent must be an XmlForm or an XmlControl. Any other parent makes the cast
            ' throw, and AssociatedLabel catches that and keeps Nothing.
            lstLabels = CType(Parent, XmlForm).Labels
            colControls = CType(Parent, XmlForm).Controls
        Else
            lstLabels = CType(Parent, XmlControl).Labels
            colControls = CType(Parent, XmlControl).Controls
        End If

        'The combined-rect is what we are compare to the label rectangle
        Dim controlRect As New Drawing.Rectangle(Me.Left, Me.Top, Me.Width, Me.Height)

        Dim doesOverlapExist As Boolean

        For Each label0 As XmlControl In lstLabels

            doesOverlapExist = False

            ' Either coordinate being smaller is enough, so a label below and to the left of the
            ' control also qualifies.
            If label0.Left < Me.Left Or label0.Top < Me.Top Then

                Dim labelRect As New Drawing.Rectangle(label0.Left, label0.Top, label0.Width, label0.Height)

                unionrect = Drawing.Rectangle.Union(labelRect, controlRect)

                For Each controlX As XmlControl In colControls

                    Dim overlapCompareRect As New Drawing.Rectangle(controlX.Left, controlX.Top, controlX.Width, controlX.Height)

                    ' Other labels count as obstacles too. Rectangle.IntersectsWith does not count
                    ' edges that only touch, so directly adjacent controls do not block a label.
                    If Not (controlX Is label0) And Not (controlX Is Me) Then
                        doesOverlapExist = unionrect.IntersectsWith(overlapCompareRect)
                        If doesOverlapExist Then Exit For
                    End If
                Next


                If Not doesOverlapExist Then
                    'Ok this label qualifies for being the "associated label"
                    currLabel = label0
                    Exit For
                End If
            Else
                'Don't perform any action since this label is not positioned before (higher or left) the current tag (control) 
            End If
        Next
        Return currLabel
    End Function

End Class
End Namespace
