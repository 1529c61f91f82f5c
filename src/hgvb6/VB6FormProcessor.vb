Option Compare Text
Option Strict Off
Option Explicit On

Imports System.Drawing
Imports System.Xml
Imports System.Reflection
Imports hgutils.VB6Compatible
Imports VBIDE

Namespace hgvb6
Public Class VB6FormProcessor

	' This file contains code to the class FormProcessor to handle processing of
	' VB6 forms.

	Private Const mcstrModuleName As String = "VB6FormProcessor"

	''' <title>ProjectItem property</title>
	''' <remarks>This property stores the project item decribing the Form currently under
	'''  consideration.
	''' </remarks>
	Private _projectItem As SupportedProjectItem = Nothing
	Private _runtime As Boolean = False
	Private _formActual As Object = Nothing
	Private _formHasMenuAlreadyProcessed As Object = False
	Private _formHasMenu As Object = False
	Private _formHwnd As Integer = 0

	' Initialize on creation
	Friend Sub New()
		MyBase.New()
	End Sub

	''' <title>New</title>
	''' <param name="item">General project item including a VB6 Form to be used for the handling of the form in
	'''  the constructor.
	''' </param>
	''' <remarks>This is the constructor for the class. This handles initialisation of the class.
	''' </remarks>
	Friend Sub New(ByVal item As SupportedProjectItem)
		MyBase.New()
		_projectItem = item
		' Activation comes first, so _formHwnd is set before anything on this form is measured.
		ActivateComponent(item.Component)
		_formActual = FindActualFormOfComponent(item.Component)
	End Sub

	''' <title>FormActual property</title>
	''' <summary>The underlying form object of the component handled by this processor.
	''' </summary>
	''' <remarks></remarks>
	Friend ReadOnly Property FormActual() As Object
		Get
			FormActual = _formActual
		End Get
	End Property

	Friend Property ProjectItem() As SupportedProjectItem
		Get
			Return _projectItem
		End Get
		Set(ByVal value As SupportedProjectItem)
			_projectItem = value
		End Set
	End Property

	''' <summary>Return a string giving the width and height of the window
	''' </summary>
	''' <remarks></remarks>
	Friend Function WindowSize() As String
		' The values are in pixels: Width and Height in twips are divided by twips per pixel, so
		' 4800 at 15 gives 320. Any failure yields an empty string.
		Try
			Dim lngObjWidth, lngObjHeight As Object
			lngObjWidth = Nothing : lngObjHeight = Nothing
			GetComponentWidthAndHeightInTwips(_projectItem, lngObjWidth, lngObjHeight)
			WindowSize = CInt(lngObjWidth).ToString & ", " & CInt(lngObjHeight).ToString
		Catch ex As Exception
			WindowSize = String.Empty
		End Try
	End Function

	''' <summary>Property FormClientAreaOffset, Return A String Giving the offset to the Client Area of the Window
	''' </summary>
	''' <remarks></remarks>
	Friend Function FormClientAreaOffset() As String
		' Any failure yields an empty string rather than a partial pair.
		Try
			FormClientAreaOffset = FormClientAreaOffsetX(_formActual).ToString & ", " & FormClientAreaOffsetY(_formActual).ToString
		Catch ex As Exception
			FormClientAreaOffset = String.Empty
		End Try
	End Function


    ''' <summary>
    ''' Maximizes and activates the designer window, then stores in _formHwnd the hwnd found by its
    ''' caption under the IDE main window; GetBorderWidth and CalcScaleMultipliers measure that
    ''' window. Any error is swallowed and leaves _formHwnd at 0.
    ''' </summary>
    Friend Sub ActivateComponent(ByVal component As VBIDE.VBComponent)

        If (component Is Nothing) Then Return

        Try
            With component
                If Not .DesignerWindow().WindowState = vbext_WindowState.vbext_ws_Maximize Then
                    .DesignerWindow().WindowState = vbext_WindowState.vbext_ws_Maximize
                    ' Lets the IDE process the resize before the window is activated and its hwnd
                    ' looked up.
                    System.Windows.Forms.Application.DoEvents()
                End If

                component.Activate()
                Dim window As VBIDE.Window = .DesignerWindow()
                window.SetFocus()

                Dim hwnd As Integer = component.VBE.MainWindow.HWnd

                _formHwnd = HelpGenUtils.GetWindowHwnd(hwnd, window.Caption)

                window = Nothing

                System.Windows.Forms.Application.DoEvents()
            End With
        Catch ex As Exception
        End Try
    End Sub

	Private Function FindActualFormOfComponent(ByRef robjComp As Object) As Object

		' Nothing when the designer cannot be obtained.
		On Error GoTo L0

		FindActualFormOfComponent = Nothing
		FindActualFormOfComponent = getVbComponentDesigner(robjComp)
		Exit Function
L0:
	End Function


	Private Function HasProperty(ByRef robjComp As Object, ByVal vstrPropertyName As String) As Boolean
		' Check for presence of a specified property on the target object.

		On Error GoTo L0

		Dim varValue As Object

		' At design time a property exists when the Properties collection yields it. At runtime a
		' listed name exists when reading its member raises no error, and a name not listed always
		' counts as present.
		If Not _runtime Then
			varValue = robjComp.Properties.Item(vstrPropertyName).Value
			Return True
		Else
			Select Case vstrPropertyName
				Case "Name"
					varValue = robjComp.Name
				Case "Text"
					varValue = robjComp.Text
				Case "Caption"
					varValue = robjComp.Caption
				Case "Left"
					varValue = robjComp.Left
				Case "Top"
					varValue = robjComp.Top
				Case "Width"
					varValue = robjComp.Width
				Case "Height"
					varValue = robjComp.Height
				Case "Hwnd"
					varValue = robjComp.hWnd
				Case "HelpContextId"
					varValue = robjComp.HelpContextId
				Case "TabIndex"
					varValue = robjComp.TabIndex
				Case "Index"
					varValue = robjComp.Index
				Case "ScaleMode"
					varValue = robjComp.ScaleMode
					Return True
				Case "BorderStyle"
					varValue = robjComp.BorderStyle
					Return True
				Case "Tabs"
					varValue = robjComp.Tabs
					Return True
				Case "TabsPerRow"
					varValue = robjComp.TabsPerRow
					Return True
				Case "TabHeight"
					varValue = robjComp.TabHeight
					Return True
				Case "Description"
					varValue = robjComp.Description
					Return True
				Case "TooltipText"
					varValue = robjComp.ToolTipText
					Return True
				Case "ScaleWidth"
					varValue = robjComp.ScaleWidth
			End Select
		End If
		Return True

L0:
		Return False
	End Function

	Private Function PropertyValue(ByRef robjComp As Object, ByVal vstrPropertyName As String) As Object

		' At design time the value comes from the designer's Properties collection. If that read
		' fails with error 438 (member not supported), control resumes once at L0 and reads the
		' member directly; intCalledMeAlready stops a second failure from looping. A HelpContextId
		' that cannot be read gives -1; other errors leave the result Nothing.
		On Error GoTo L2

		Dim prp As Object = Nothing
		Dim intCalledMeAlready As Integer = 0

		If Not _runtime Then
			prp = robjComp.Properties.Item(vstrPropertyName).Value
			GoTo L1
		End If

L0:
		' Runtime reads, and the design-time fallback; a name not listed here yields Nothing.
		Select Case vstrPropertyName
			Case "Name"
				prp = robjComp.Name
			Case "Text"
				prp = robjComp.Text
			Case "Caption"
				prp = robjComp.Caption
			Case "Left"
				prp = robjComp.Left
			Case "Top"
				prp = robjComp.Top
			Case "Width"
				prp = robjComp.Width
			Case "Height"
				prp = robjComp.Height
			Case "Hwnd"
				prp = robjComp.hWnd
			Case "HelpContextId"
				prp = robjComp.HelpContextId
			Case "TabIndex"
				prp = robjComp.TabIndex
			Case "Index"
				prp = robjComp.Index
			Case "ScaleMode"
				prp = robjComp.ScaleMode
			Case "BorderStyle"
				prp = robjComp.BorderStyle
			Case "Tabs"
				prp = robjComp.Tabs
			Case "TabsPerRow"
				prp = robjComp.TabsPerRow
			Case "TabHeight"
				prp = robjComp.TabHeight
			Case "Description"
				prp = robjComp.Description
			Case "TooltipText"
				prp = robjComp.ToolTipText
			Case "ScaleWidth"
				prp = robjComp.ScaleWidth
			Case Else
		End Select
L1:
		PropertyValue = prp

		Exit Function
L2:
		If vstrPropertyName = "HelpContextId" Then
			prp = -1
			Resume L1
		Else
			If intCalledMeAlready = 0 Then
				intCalledMeAlready = intCalledMeAlready + 1
				If Err.Number = 438 Then
					Resume L0
				End If
			End If
		End If

	End Function

	''' <summary>
	''' A VBForm's caption lives on its parent. When no caption is found, the component's Name is
	''' used, then its parent's Name.
	''' </summary>
	Private Function ComponentCaptionGet(ByVal robjComp As Object) As String

		On Error Resume Next

		Dim objComponent As Object

		'   First, try the caption for the specified component.
		ComponentCaptionGet = ""
		objComponent = robjComp
		If ObjectTypeName(objComponent) = "VBForm" Then
			If HasProperty(objComponent.Parent, "Caption") Then
				ComponentCaptionGet = PropertyValue(objComponent.Parent, "Caption")
			End If
		Else
			If HasProperty(objComponent, "Caption") Then
				ComponentCaptionGet = PropertyValue(objComponent, "Caption")
			End If
		End If

		If Len("Caption") = 0 Then
			ComponentCaptionGet = objComponent.Caption
		End If

		If Len(ComponentCaptionGet) = 0 Then
			ComponentCaptionGet = robjComp.Name
		End If

		If Len(ComponentCaptionGet) = 0 Then
			ComponentCaptionGet = robjComp.Parent.Name
		End If

	End Function

	''' <summary>
	''' A member of a control array is named with its index, e.g. "txtName(2)". An Index of -1 or
	''' empty means the control is not in an array.
	''' </summary>
	Private Function ControlNameGet(ByVal TheControl As Object) As String

		If TheControl Is Nothing Then
			ControlNameGet = String.Empty
		Else
			ControlNameGet = PropertyValue(TheControl, "Name")
			If HasProperty(TheControl, "Index") Then
				' An index is necessary for a control array
				Dim strIndex As String
				strIndex = PropertyValue(TheControl, "Index")
				If Not ((strIndex = "-1") Or _
						(strIndex = "")) Then
					ControlNameGet = ControlNameGet & "(" & strIndex & ")"
				End If
			End If
		End If
	End Function

	' Obtain the caption of a parameter control.
	Private Function ControlCaptionGet(ByVal TheControl As Object) As String
		ControlCaptionGet = String.Empty
		If HasProperty(TheControl, "Caption") Then
			ControlCaptionGet = PropertyValue(TheControl, "Caption")
		End If
        If Len(ControlCaptionGet) > 0 Then
            ControlCaptionGet = hgutils.Utils.ReplaceSingleAmpersand(ControlCaptionGet)
        End If
	End Function

	''' <summary>
	''' Design time uses Container. At runtime Parent is tried first, then ControlObject.Parent when
	''' Parent raises.
	''' </summary>
	Private Function ParentOfControl(ByRef rctl As Object) As Object

		On Error Resume Next

		If Not _runtime Then
			ParentOfControl = rctl.Container
		Else
			ParentOfControl = rctl.Parent
			If Err.Number Then
				ParentOfControl = rctl.ControlObject.Parent
			End If
		End If
	End Function

	Private Function ControlAssociatedLabel(ByVal ctl As Object, Optional ByRef rctlParent As Object = Nothing) As String

		On Error GoTo L1

		Dim sColl As Object
		Dim TheControl As Object
		Dim lngThisTabIndex As Integer
		Dim ctlParent As Object

		ControlAssociatedLabel = String.Empty
		' Return empty string unless using a type of control that could be associated with a label.
		Select Case ObjectTypeName(ctl).ToLower
			' Only these types can take their caption from a label.
			Case "textbox", "combobox", "listbox"
			Case Else
				Exit Function
		End Select
		If rctlParent IsNot Nothing Then
			ctlParent = rctlParent
		Else
			ctlParent = ParentOfControl(ctl)
		End If
		lngThisTabIndex = PropertyValue(ctl, "TabIndex")

		If Not _runtime Then
			If ObjectTypeName(ctlParent) = "Form" Then
				sColl = ctlParent.Controls
			Else
				sColl = ctlParent.ContainedVBControls
			End If
		Else
			sColl = Me.myControls(ctlParent)
		End If

		For Each TheControl In sColl
			' The label is the sibling whose TabIndex is one less: a TextBox at TabIndex 5 takes
			' the caption of a Label at TabIndex 4. Only controls in the same container are
			' searched.
			If (CLng(PropertyValue(TheControl, "TabIndex")) + 1 = lngThisTabIndex) Then
				If ObjectTypeName(TheControl) = "Label" Then
					ControlAssociatedLabel = PropertyValue(TheControl, "Caption")
					Exit For
				End If
			End If
		Next TheControl
L1:
	End Function

	''' <summary>
	''' Tries ClassName first, which design-time VBControl objects expose, then the runtime type
	''' name. The result also serves as an XML element name, which is why it passes through
	''' ReplaceAllNonAlphaNumericCharacters.
	''' </summary>
	Friend Function ObjectTypeName(ByVal rctl As Object) As String
		On Error Resume Next
		ObjectTypeName = String.Empty
		ObjectTypeName = rctl.ClassName.ToString()

		If Err.Number Then
			ObjectTypeName = TypeName(rctl)
		End If
		ObjectTypeName = hgutils.Utils.ReplaceAllNonAlphaNumericCharacters(ObjectTypeName)
	End Function

	''' <summary>
	''' Puts every SSTab or TabControl on its first page. Error 438 from the design-time path
	''' switches to the runtime Controls collection; any other error ends the sub.
	''' </summary>
	Private Sub SetFirstPageVisibleForTabControls(ByVal rfrmActual As Object)

		On Error GoTo L1

		Dim objCtls As Object
		Dim ctl As Object
		If Not _runtime Then
			objCtls = rfrmActual.ContainedVBControls
		Else
			objCtls = myControls(rfrmActual)
		End If
		For Each ctl In objCtls
			Select Case TypeName(ctl.ControlObject)
				Case "SSTab", "TabControl"
					ctl.ControlObject.Tab = 0
					HelpGenUtils.myDoevents()
			End Select
		Next ctl

L0:
		Exit Sub
L1:
		If Err.Number = 438 Then
			Resume L2
		End If
		Resume L0
L2:
		On Error Resume Next
		For Each ctl In rfrmActual.Controls
			Select Case TypeName(ctl)
				Case "SSTab", "TabControl"
					ctl.Tab = 0
					HelpGenUtils.myDoevents()
			End Select
		Next ctl
	End Sub

	' Return an integer the corresponds to VB6's ScaleMode property.
	Private Function ScaleMode(ByVal rfrmActual As Object) As Integer
		Try
			ScaleMode = PropertyValue(rfrmActual, "ScaleMode")
		Catch ex As Exception
			ScaleMode = 0
		End Try
	End Function

	''' <summary>
	''' Climbs the Container chain and returns the outermost object reached; an object without
	''' Container ends the climb there. A control with no container gives Nothing.
	''' </summary>
	Private ReadOnly Property FormOfControl(ByVal rctl As Object) As Object
		Get

			On Error GoTo L0

			Dim objForm As Object

			objForm = Nothing
			Dim objCont As Object
			objCont = Nothing
			objCont = rctl.Container

			While Not objCont Is Nothing
				objForm = objCont
				objCont = objCont.Container
			End While
L0:
			FormOfControl = objForm
		End Get
	End Property

	' Obtain the collection of controls (in VB6 or VB2005) for the given object.
	Private ReadOnly Property myControls(ByVal robj As Object) As Object
		Get
			' Returns only the direct children of robj, those whose Container is robj. When robj
			' has no Controls collection, the error leads to L0, which filters the Controls of the
			' outermost object found by FormOfControl instead.
			On Error GoTo L2

			Dim RetValue As New Collection
			Dim objForm As Object

			Dim objCtl As Object
			myControls = robj.Controls
			For Each objCtl In robj.Controls
				If objCtl.Container Is robj Then
					RetValue.Add(objCtl)
				End If
			Next objCtl
			myControls = RetValue
			Exit Property
L0:
			On Error GoTo L1
			objForm = Me.FormOfControl(robj)
			If Not objForm Is Nothing Then
				For Each objCtl In objForm.Controls
					If objCtl.Container Is robj Then
						RetValue.Add(objCtl)
					End If
				Next objCtl
			End If
L1:
			myControls = RetValue

			Exit Property
L2:
			Resume L0

		End Get
	End Property

	' Return a ControlCollection for a Form component.
	Friend Function ComponentControlsCollectionGet() As ControlsCollection

		' Ignored control types are left out. On error the exception is reported and the controls
		' gathered so far are returned.
		Dim RetValue As New ControlsCollection()
		Dim CurrentControl As VBControl
		Try
			For Each CurrentControl In ProjectItem.Component.Designer.ContainedVBControls
				If Not HelpGenUtils.IsIgnoredControlType(ObjectTypeName(CurrentControl)) Then
					RetValue.Add(CurrentControl)
				End If
			Next
		Catch ex As Exception
			Processor.ReportError(ex)
		End Try
		Return RetValue

	End Function

	' Get the items contained in a control, be it a ToolBar, StatusBar, DataGridView, ListView, etc.
	' (A form's collection of controls can be obtained through ComponentControlsCollectionGet.)
	Friend Function ControlsCollectionGet(ByVal rctl As Object) As Object

		Dim RetValue As New ControlsCollection()
		Dim objCtls As Object
		Dim ctl As Object

		Try
			If Not _runtime Then
				objCtls = rctl.ContainedVBControls
			Else
				objCtls = myControls(rctl)
			End If
			For Each ctl In objCtls
                If Not HelpGenUtils.IsIgnoredControlType(ObjectTypeName(ctl)) Then RetValue.Add(ctl)
            Next
        Catch ex As Exception
            Processor.ReportError(ex)
		End Try
		Return RetValue
	End Function


	Friend Function FormHasMenus(ByVal frmActual As Object) As Boolean

		'****************************************************************
		' FormHasMenus - a True/False property that indicates whether
		'   or not the current form contains a menu.

		Dim objCntls As Object
		Dim objCntl As Object
		Dim strObjType As String

		' The scan runs only once for the form held in _formActual; any other form object is
		' scanned again on every call. _formHasMenu is shared by both cases and is only ever set
		' to True here.
		If Not (frmActual Is Me._formActual And _formHasMenuAlreadyProcessed) Then

			objCntls = Nothing

			Try
				If Not _runtime Then
					objCntls = frmActual.VBControls
				Else
					objCntls = frmActual.Controls
				End If
				For Each objCntl In objCntls
					strObjType = ObjectTypeName(objCntl)
					If LCase(strObjType) = "menu" Then
						_formHasMenu = True
					End If
				Next objCntl
			Catch ex As Exception
				Processor.ReportError(ex)
			End Try
			Try
				Runtime.InteropServices.Marshal.ReleaseComObject(objCntls)
			Catch
			End Try
			_formHasMenuAlreadyProcessed = True
		End If
		FormHasMenus = _formHasMenu

	End Function


	' Obtain the Caption of the given target component's top-level window (form).
	Private Function ComponentWindowCaptionGet(ByVal robjComp As Object) As String
		On Error GoTo L0
		If Not _runtime Then
			Return robjComp.DesignerWindow.Caption
		Else
			Return robjComp.Caption
		End If
L0:
	End Function

	' Activates the given tab page number of the specified TabControl object within the given form.
	Private Function TabPageActivate(ByVal rfrmActual As Object, ByVal rctlTabComp As Object, ByVal vlngTabPageIdx As Integer) As Object
		Dim retVal As Object = Nothing

		Try
			If Not _runtime Then
				retVal = rctlTabComp.ControlObject
			Else
				retVal = rctlTabComp
			End If
			retVal.Tab = vlngTabPageIdx
			HelpGenUtils.myDoevents()
		Catch ex As Exception
			Processor.ReportError(ex)
		End Try

		Return retVal
	End Function

	' Obtain the caption of the specified tab page for the given form.
	Private Function TabPageCaptionGet(ByVal rctlTabComp As Object, ByVal vlngTabIdx As Integer, Optional ByVal vfSetTabAsActive As Boolean = True) As String
		Dim objCtlX As Object = Nothing
		TabPageCaptionGet = String.Empty
		Try
			If Not _runtime Then
				objCtlX = rctlTabComp.ControlObject
			Else
				objCtlX = rctlTabComp
			End If
			If vfSetTabAsActive Then
				objCtlX.Tab = vlngTabIdx
				HelpGenUtils.myDoevents()
			End If
			TabPageCaptionGet = objCtlX.Caption
			TabPageCaptionGet = Replace(TabPageCaptionGet, "&", "")
		Catch
		End Try
	End Function

	' Obtain the caption of the given tabpage-control (SSTab, TabControl).
	Private Function TabControlCaptionGet(ByVal rctlTab As Object) As String
		Dim objCtlX As Object = Nothing
		TabControlCaptionGet = String.Empty
		Try
			If Not _runtime Then
				objCtlX = rctlTab.ControlObject
			Else
				objCtlX = rctlTab
			End If
			TabControlCaptionGet = objCtlX.Name
			TabControlCaptionGet = Replace(TabControlCaptionGet, "&", "")
		Catch
		End Try
	End Function

	' Obtain the quantity of the given TabPage-Control's pages (available tab areas, such as SSTab.Tabs).
	Private Function TabControlPagesQtyGet(ByVal rctlTab As Object) As Integer
		Dim objCtlX As Object = Nothing
		TabControlPagesQtyGet = 0
		Try
			If Not _runtime Then
				objCtlX = rctlTab.ControlObject
			Else
				objCtlX = rctlTab
			End If
			TabControlPagesQtyGet = objCtlX.Tabs
		Catch
		End Try
	End Function

	' Obtain the collection of controls for a given tab page.
	' This includes VB6 SSTab and VB.Net TabControl.
    Private Function TabPageControlsCollectionGet(ByVal rctlTab As Object, ByVal vlngTabIdx As Integer) As Object

        Dim RetValue As New ControlsCollection()
        Dim objCtls As Object = Nothing

        Try
            If Not _runtime Then
                objCtls = rctlTab.ContainedVBControls
            Else
                objCtls = myControls(rctlTab)
            End If

            Dim ctl As Object
            For Each ctl In objCtls
                If Not HelpGenUtils.IsIgnoredControlType(ObjectTypeName(ctl)) Then RetValue.Add(ctl)
            Next
        Catch
        End Try

        Return RetValue
    End Function

	Private Function IsCorrectTypeForAForm(ByVal TypeComponent As Integer) As Boolean
		On Error GoTo L1

		Select Case TypeComponent
			Case vbext_ComponentType.vbext_ct_VBForm, vbext_ComponentType.vbext_ct_VBMDIForm, _
				 vbext_ComponentType.vbext_ct_UserControl, vbext_ComponentType.vbext_ct_DocObject, _
				 vbext_ComponentType.vbext_ct_PropPage
			Case Else
				Return False
		End Select
		Return True
L1:
		' Catch-all for "Function Succeeded".
		Return False

	End Function

	Private Function DisplayModel() As Integer
		DisplayModel = 1
	End Function

	Private ReadOnly Property FormNamePrefix() As String
		Get
			Return "dlg"
		End Get
	End Property

    Friend Function BorderStyle(ByVal rfrmActual As Object) As Integer

        BorderStyle = 0
        ' Nothing means the form of this processor; 0 is returned when BorderStyle cannot be read.
        If rfrmActual Is Nothing Then rfrmActual = _formActual
        Try
            Dim objRelatedWindow As Object
            If Not _runtime Then
                objRelatedWindow = rfrmActual.Parent
            Else
                objRelatedWindow = rfrmActual
            End If
            If HasProperty(objRelatedWindow, "BorderStyle") Then
                BorderStyle = PropertyValue(objRelatedWindow, "BorderStyle")
            End If
        Catch ex As Exception
        End Try

    End Function

	' Return offset from top of control.  This is important because VB8 wraps an additional step--a container around the control itself.
	' VB6 treats scrollbars as part of the control.  VB8 does not.  Calendar control in VB8 has to have an offset since it doesn't really
	' represent the top-left of the calendar control itself; there is a little more space in VB8 than in VB6.
	' Offsets of .09" in X and .03" in Y make the calendar fit perfectly, so that seems to be an appropriate multiplier.
	' DataGrid and DatePicker do not require an offset.
	Private Function ControlSectionOffsetFromTop(ByVal rfrmActual As Object, ByVal rctl As Object) As Integer
		ControlSectionOffsetFromTop = 0
	End Function

    Private Sub GetComponentWidthAndHeightScaled(ByVal robjComp As Object, ByVal rfrmActual As Object, ByRef rvarWidth As Object, ByRef rvarHeight As Object, ByVal vfCaptureReportPreviewAreaOnly As Boolean)

        ' Obtain values for width and height.
        rvarWidth = PropertyValue(robjComp, "Width")
        rvarHeight = PropertyValue(robjComp, "Height")
        rvarWidth = rvarWidth / Screen_TwipsPerPixelX()
        rvarHeight = rvarHeight / Screen_TwipsPerPixelY()

    End Sub

    Private Sub GetNonClientMetrics(ByVal vlngBorderStyle As Integer, ByRef rlngMax As Integer, ByRef rlngBorderWidth As Integer, ByRef rlngMenuHeight As Integer)

        Dim objNCM As New CNonClientMetrics

        objNCM.SearchMetrics()
        rlngMax = objNCM.GetFormNCM(vlngBorderStyle)

        rlngBorderWidth = objNCM.BorderWidth
        rlngMenuHeight = objNCM.HeightMenus

    End Sub

	' This is an approximation for the client area point of origin.
	' There is no practical way to find it otherwise.
	' Most WinForm components come with a little extra whitespace inside thier outer perimeters, and this figures in to the position of text components on the "screen."  A form's non-client area is also figured in here.
	' This is not really alterable to reflect exactly what gets put on the screen.  All you receive is the position of the object in ScaleMode units, and a general whitespace based on the type of component.
	' Calculates the vertical offset.
	Private Function FormClientAreaOffsetY(ByVal rfrmActual As Object) As Integer
		Dim lngWindowBorderWidth As Integer = GetBorderWidth()
		Dim iMult As Integer = 4    ' For no border
		Dim lngBorderStyle As Integer = BorderStyle(rfrmActual)
		Dim lngBorderWidth As Integer
		Dim lngTitleHeight As Integer
		Dim lngMenuHeight As Integer

		GetNonClientMetrics(lngBorderStyle, lngTitleHeight, lngBorderWidth, lngMenuHeight)

		' In VB6, BorderStyle 0 is none and 1, 3 and 4 are the fixed styles. Every other value,
		' including the sizable 2 and 5, keeps the multiplier 4.
		Select Case lngBorderStyle
			Case 1, 3, 4
				iMult = 3
				' Normal mode - no sizable border
			Case 0
				iMult = 0
		End Select
		' Example: a title of 23, a border of 4 and BorderStyle 2 give 23 + 4 * 4 = 39, and a menu
		' height of 20 makes it 59. BorderStyle 1 gives 23 + 12 = 35.
		FormClientAreaOffsetY = lngTitleHeight + (lngBorderWidth * iMult)

        If FormHasMenus(rfrmActual) Then
            FormClientAreaOffsetY = FormClientAreaOffsetY + lngMenuHeight
        End If

    End Function


	' Calculates the horizontal offset.
	Private Function FormClientAreaOffsetX(ByVal rfrmActual As Object) As Integer

		Dim iMult As Integer = 4    ' For no border
		Dim lngBorderWidth As Integer
        Dim lngBorderStyle As Integer = BorderStyle(rfrmActual)
        Dim lngTitleHeight As Integer
        Dim lngMenuHeight As Integer

        GetNonClientMetrics(lngBorderStyle, lngTitleHeight, lngBorderWidth, lngMenuHeight)

        Select Case lngBorderStyle
            Case 1, 3, 4
                iMult = 3
                ' Normal mode - no sizable border
            Case 0
                iMult = 0
        End Select

        ' Only the border counts horizontally: a border width of 4 gives 12 in a fixed style, 16
        ' in a sizable one and 0 with no border.
        Return lngBorderWidth * iMult

    End Function

	Private Function ComponentTypeName(ByVal robjComp As Object) As String
		ComponentTypeName = "Form"
	End Function

	' This is the top of the control's visible border.
	' There are options where the actual control may start later, such as DataGrid and DatePicker.
	Private Function ControlSectionOffsetX(ByVal rctl As Object) As Integer
		ControlSectionOffsetX = 0 ' Default to no extra considerations...
	End Function

	Private Function ControlSectionOffsetY(ByVal rctl As Object) As Integer
		ControlSectionOffsetY = 0 ' Default to no extra considerations...
	End Function

	' Gives a control's associated HTML fragment of code for a rectangle (if need be) and the offset.
	Private Function ControlSectionTitleHeight(ByVal rctl As Object) As Integer
		ControlSectionTitleHeight = 0 ' Default to no extra considerations...
	End Function

	Private Function FormSectionsXML(ByVal rfrmActual As Object) As String
		FormSectionsXML = ""
	End Function

	' Gets the given control's Index and TabIndex.
	Private Sub GetControlIndexes(ByVal rctl As Object, ByRef rlngTabIndex As Integer, ByRef rlngIndex As Integer)
		' A failed read gives Nothing, which CInt turns into 0.
		On Error Resume Next
		rlngTabIndex = CInt(PropertyValue(rctl, "TabIndex"))
		rlngIndex = CInt(PropertyValue(rctl, "Index"))
	End Sub

	' Obtain the name of the appropriate parent control for the given label; otherwise, obtain an empty string.
	Private Function GetLabelControlParentName(ByVal rctl As Object) As String
		GetLabelControlParentName = ""
	End Function

	' Return a string giving the Width and Height of a certain dialog in twips
	Private Sub GetComponentWidthAndHeightInTwips(ByVal robjComp As Object, ByRef rvarWidth As Object, ByRef rvarHeight As Object)
		rvarWidth = PropertyValue(robjComp, "Width") / Screen_TwipsPerPixelX()
		rvarHeight = PropertyValue(robjComp, "Height") / Screen_TwipsPerPixelY()
	End Sub

	Friend Sub GetControlRectangleInTwips(ByVal robjComp As Object, ByVal rctl As Object, ByRef rlngLeft As Integer, ByRef rlngTop As Integer, ByRef rlngWidth As Integer, ByRef rlngHeight As Integer)
		Dim sngConstToMultiplyX, sngConstToMultiplyY As Double
		Dim objR As ObjectRectangle
		Dim lScaleMode As GlobalDefsAndVars.ScaleModeConstants

		lScaleMode = CType(ScaleMode(robjComp), GlobalDefsAndVars.ScaleModeConstants)
		CalcScaleMultipliers(lScaleMode, sngConstToMultiplyX, sngConstToMultiplyY, robjComp)
		GetObjectRectangle(rctl, objR)
		If MyContainerIsForm(rctl) Then
			' The multiplier turns scale units into twips, and the division turns twips into
			' pixels. For example, Left 100 in pixel scale at 15 twips per pixel gives 100 * 15 /
			' 15 = 100.
			rlngLeft = objR.Left * sngConstToMultiplyX / Screen_TwipsPerPixelX()
			rlngTop = objR.Top * sngConstToMultiplyY / Screen_TwipsPerPixelY()
			rlngWidth = objR.Width * sngConstToMultiplyX / Screen_TwipsPerPixelX()
			rlngHeight = objR.Height * sngConstToMultiplyY / Screen_TwipsPerPixelY()
		Else
			' Controls inside another container are divided without the multiplier, so their
			' positions are taken as twips.
			rlngLeft = objR.Left / Screen_TwipsPerPixelX()
			rlngTop = objR.Top / Screen_TwipsPerPixelY()
			rlngWidth = objR.Width / Screen_TwipsPerPixelX()
			rlngHeight = objR.Height / Screen_TwipsPerPixelY()
		End If
	End Sub

	' Get the tab rectangle (SSTab) individually [not the client area].

	Private Sub GetTabPageTabRectangleInTwips(ByVal vlngTabIdx As Integer, ByVal robjComp As Object, ByVal rctl As Object, ByRef rlngLeft As Integer, ByRef rlngTop As Integer, ByRef rlngWidth As Integer, ByRef rlngHeight As Integer)

		Dim sngConstToMultiplyX, sngConstToMultiplyY As Double
		Dim objR As ObjectRectangle
		Dim lngCtlLeft, lngCtlTop, lngCtlWidth, lngCtlHeight As Integer
		Dim lngThisColumn As Integer
		Dim lngTabs, lngTabsPerRow, lngRemainingRows As Integer
		Dim singTabWidth, singTabHeight As Single

		Dim lScaleMode As GlobalDefsAndVars.ScaleModeConstants
		lScaleMode = CType(ScaleMode(robjComp), GlobalDefsAndVars.ScaleModeConstants)
		CalcScaleMultipliers(lScaleMode, sngConstToMultiplyX, sngConstToMultiplyY, robjComp)
		GetObjectRectangle(rctl, objR)
		GetControlRectangleInTwips(robjComp, rctl, lngCtlLeft, lngCtlTop, lngCtlWidth, lngCtlHeight)
		' Assume error relates to the ComControl's control not supporting these,
		'  and fall back to default (single) tab.
		On Error Resume Next
		lngTabs = PropertyValue(rctl, "Tabs")
		lngTabsPerRow = PropertyValue(rctl, "TabsPerRow")
		singTabHeight = PropertyValue(rctl, "TabHeight")

		If lngTabsPerRow > 0 Then
			' Column within the row: tab 4 with 3 per row is column 1. A TabsPerRow of 0 uses the
			' index itself as the column.
			lngThisColumn = vlngTabIdx Mod lngTabsPerRow
		Else
			lngThisColumn = vlngTabIdx
		End If
		' Worked example with 6 tabs and 3 per row: tab 1 gives (5 \ 3) - (1 \ 3) = 1 and sits one
		' tab height below the control top, while tab 4 gives 0.
		lngRemainingRows = (lngTabs - 1) \ lngTabsPerRow - (vlngTabIdx \ lngTabsPerRow)
		' Each tab takes an equal share of the control width: 300 over 3 per row gives 100, so
		' column 1 starts 100 to the right of the control's left.
		singTabWidth = lngCtlWidth / lngTabsPerRow
		If MyContainerIsForm(rctl) Then
			singTabHeight = singTabHeight * sngConstToMultiplyY / Screen_TwipsPerPixelY()
		Else
			singTabHeight = singTabHeight / Screen_TwipsPerPixelY()
		End If
		rlngLeft = lngThisColumn * singTabWidth + lngCtlLeft
		rlngTop = lngRemainingRows * singTabHeight + lngCtlTop
		rlngHeight = singTabHeight
		rlngWidth = singTabWidth
	End Sub

	''' <summary>
	''' False for Nothing or for an object without a readable Container.
	''' </summary>
	Private Function MyContainerIsForm(ByRef robj As Object) As Boolean
		If robj Is Nothing Then
			Return False
		End If
		Dim robjContainer As Object
		robjContainer = Container(robj)
		If robjContainer Is Nothing Then
			Return False
		End If
		Return ObjectIsForm(robjContainer)
	End Function

	' Determines if this object type is likely to have a start up position property.
	Private Function HasStartUpPositionPrp(ByRef robj As Object) As Boolean
		On Error GoTo L0

		Dim startup As Integer = robj.StartUpPosition
		' True if operation succeeds
		Return True
L0:
		' False if operation fails
		Return False
	End Function

	''' <summary>
	''' Besides the design-time VBForm type, any object exposing StartUpPosition is taken as a form.
	''' </summary>
	Private Function ObjectIsForm(ByRef robj As Object) As Boolean
		If robj Is Nothing Then Return False
		ObjectIsForm = TypeName(robj) = "VBForm"
		If ObjectIsForm Then Exit Function
		ObjectIsForm = HasStartUpPositionPrp(robj)
	End Function

	Private ReadOnly Property Container(ByVal robj As Object) As Object
		Get
			Try
				Container = robj.Container
			Catch ex As Exception
				Container = Nothing
			End Try
		End Get
	End Property


	Private Structure ObjectRectangle
		Dim Left As Single
		Dim Width As Single
		Dim Top As Single
		Dim Height As Single
	End Structure

	Private Sub GetObjectRectangle(ByVal robj As Object, ByRef rObjectRectangle As ObjectRectangle)
		' Reads through PropertyValue first, then the members directly; when both fail, all four
		' fields are -1.
		On Error GoTo L1
		rObjectRectangle.Left = PropertyValue(robj, "Left")
		rObjectRectangle.Top = PropertyValue(robj, "Top")
		rObjectRectangle.Width = PropertyValue(robj, "Width")
		rObjectRectangle.Height = PropertyValue(robj, "Height")
		Exit Sub
L0:
		On Error GoTo L2
		With robj
			rObjectRectangle.Left = .Left
			rObjectRectangle.Top = .Top
			rObjectRectangle.Width = .Width
			rObjectRectangle.Height = .Height
		End With
		Exit Sub
L1:
		Resume L0
L2:
		rObjectRectangle.Left = -1
		rObjectRectangle.Top = -1
		rObjectRectangle.Width = -1
		rObjectRectangle.Height = -1
		Err.Clear()
		Exit Sub
	End Sub

	' Obtain the width subtracted from the left and right sides of a given form.
	Private Function GetBorderWidth() As Integer
		On Error Resume Next

		Dim frmRect As Rectangle, clntRect As Rectangle
		Dim intTemp As Integer

		'  [each item below] / PixelsPerInchCons - width of control left uneeded border [and right uneeded border]
		'  FYI: subtract 1 pixel from this for the first line outside the client area
		'       otherwise lines will not print

		GetBorderWidth = 0
		frmRect = User32.GetWindowRectangle(_formHwnd)
		clntRect = User32.GetClientRectangle(_formHwnd)
		' Half the difference between window and client widths is the border on each side: 816 and
		' 800 give 8. Assigning to Integer rounds a half to even, so 17 / 2 gives 8.
		intTemp = (frmRect.Width - clntRect.Width) / 2

		GetBorderWidth = intTemp

	End Function

	' Calculate the constant to multiply the measurement to achieve a twips measurement.
	Private Sub CalcScaleMultipliers(ByRef rScaleModeForm As GlobalDefsAndVars.ScaleModeConstants, _
			ByRef rdblConstToMultiplyX As Double, ByRef rdblConstToMultiplyY As Double, ByVal robjComp As Object)

		Dim hWndActual As Integer

		Dim FormScaleMultiplierX As Double
		Select Case rScaleModeForm
			Case GlobalDefsAndVars.ScaleModeConstants.vbUser
				On Error Resume Next
				Dim objctlDimension As Rectangle, objclntDimension As Rectangle
				' Get hWnd for the child window that holds the data we want to display.
				' If a form "user object" was passed to this procedure, then get the form's hWnd.  This
				' may require "walking" thru the user object's related control objects until you find
				' the first form object with an hWnd...or just get the containing form.
				' If a control was passed to this procedure, then get the Container's hWnd.
				hWndActual = _formHwnd
				' _formHwnd is set by ActivateComponent; when no window was found there, the hwnd
				' is looked up again by caption.
				If hWndActual = 0 Then
					hWndActual = GetComponentHwnd(robjComp, Me.FormActual)
				End If

				' Calculate width and height "multipliers"
				objctlDimension = User32.GetWindowRectangle(hWndActual)
				objclntDimension = User32.GetClientRectangle(hWndActual)

				' In user scale, the outer-to-client ratio of the form window is taken out of
				' Width before dividing by ScaleWidth. Example: Width 6000, an outer width of 416
				' against a client width of 400 gives 1.04, and with ScaleWidth 100 the multiplier
				' is 6000 / 1.04 / 100, about 57.7 twips per unit.
				Dim sngHFactor As Double = objctlDimension.Height / objclntDimension.Height
				FormScaleMultiplierX = objctlDimension.Width / objclntDimension.Width

				rdblConstToMultiplyX = PropertyValue(robjComp, "Width") / FormScaleMultiplierX / PropertyValue(robjComp, "ScaleWidth")

				rdblConstToMultiplyY = (PropertyValue(robjComp, "Height") / sngHFactor) / PropertyValue(robjComp, "ScaleHeight")

				' Any failure in this branch falls back to 1, so values pass through unscaled.
				If Not Err.Number = 0 Then
					rdblConstToMultiplyX = 1 : rdblConstToMultiplyY = 1
				End If
			Case GlobalDefsAndVars.ScaleModeConstants.vbTwips
				rdblConstToMultiplyX = 1 : rdblConstToMultiplyY = 1
			' Fixed factors in twips per unit: 20 per point, 1440 per inch, about 567 per
			' centimetre, and 120 by 240 per character. A mode not listed leaves both values as
			' passed in, and callers pass fresh zeros.
			Case GlobalDefsAndVars.ScaleModeConstants.vbPoints
				rdblConstToMultiplyX = 20 : rdblConstToMultiplyY = 20
			Case GlobalDefsAndVars.ScaleModeConstants.vbPixels
				rdblConstToMultiplyX = Screen_TwipsPerPixelX() : rdblConstToMultiplyY = Screen_TwipsPerPixelY()
			Case GlobalDefsAndVars.ScaleModeConstants.vbCharacters
				rdblConstToMultiplyX = 120 : rdblConstToMultiplyY = 240
			Case GlobalDefsAndVars.ScaleModeConstants.vbInches
				rdblConstToMultiplyX = 1440 : rdblConstToMultiplyY = 1440
			Case GlobalDefsAndVars.ScaleModeConstants.vbMillimeters
				rdblConstToMultiplyX = 56.69 : rdblConstToMultiplyY = 56.69
			Case GlobalDefsAndVars.ScaleModeConstants.vbCentimeters
				rdblConstToMultiplyX = 566.9 : rdblConstToMultiplyY = 566.9
		End Select
	End Sub

	' Extracts hWnd for the given control.
	Friend Function GetComponentHwnd(ByVal robjComp As Object, ByVal frmActual As Object) As Integer

		' At design time the window is found by its caption under the IDE main window; 0 on any
		' failure.
		Dim strComponentCaption As String = String.Empty
		Try
			HelpGenUtils.myDoevents()
			strComponentCaption = ComponentWindowCaptionGet(robjComp)
			If Not _runtime Then
				GetComponentHwnd = HelpGenUtils.GetWindowHwnd(_projectItem.Component.VBE.MainWindow.HWnd, strComponentCaption)
			Else
				GetComponentHwnd = frmActual.hWnd
			End If
		Catch ex As Exception
			GetComponentHwnd = 0
		End Try

	End Function

	' Get and encode all the menus, toolbars and status bars of the form in xml.
	Friend Sub ProcessMenu(ByVal formActual As Object, ByRef xmlTextWriter As XmlTextWriter)
		If formActual Is Nothing Then Exit Sub

		Dim VBControl As VBIDE.VBControl
		Dim VBControlname As String
		Dim MenusCol As New List(Of VBIDE.VBControl)   ' as VBControls
		Dim objC As VBIDE.VBControl
		Dim ToolbarCol As New List(Of VBIDE.VBControl) ' as VBControls
		Dim StatusbarCol As New List(Of VBIDE.VBControl) ' as VBControls


		Try
			' The CType needs a design-time VBIDE.VBForm. A failure anywhere in the scan leaves
			' the lists holding what was collected so far.
			For Each VBControl In CType(formActual, VBIDE.VBForm).VBControls
				' Only controls sitting directly on the form are collected; submenus are reached
				' through ContainedVBControls below.
				If TypeOf (VBControl.Container) Is VBIDE.VBForm Then
					VBControlname = ObjectTypeName(VBControl)
					Select Case VBControlname
						Case "Menu"
							MenusCol.Add(VBControl)
						Case "ToolBar"
							ToolbarCol.Add(VBControl)
						Case "StatusBar"
							StatusbarCol.Add(VBControl)
						Case Else
					End Select
				End If
			Next VBControl
		Catch ex As Exception
		End Try

		If MenusCol.Count > 0 Then
			xmlTextWriter.WriteStartElement("Menus")

            For Each objC In MenusCol
                Dim mnuItem As String = ControlCaptionGet(objC).Trim
                ' A separator or an empty caption is skipped together with all of its submenus.
                If Not mnuItem = "-" AndAlso mnuItem.Length > 0 Then
                    xmlTextWriter.WriteStartElement(ObjectTypeName(objC))
                    xmlTextWriter.WriteAttributeString("Name", ControlNameGet(objC))
                    xmlTextWriter.WriteAttributeString("Caption", mnuItem)

                    If objC.ContainedVBControls.Count > 0 Then
                        xmlTextWriter.WriteStartElement("MenuItems")
                        Dim mnuObjItem As VBIDE.VBControl
                        For Each mnuObjItem In objC.ContainedVBControls
                            MenuEntryXML(mnuObjItem, xmlTextWriter)
                        Next
                        xmlTextWriter.WriteEndElement() ' menuitems
                    End If
                    xmlTextWriter.WriteEndElement() ' menu
                End If
            Next
            xmlTextWriter.WriteEndElement() ' menus
        End If

		If ToolbarCol.Count > 0 Then
            xmlTextWriter.WriteStartElement("ToolBars")
            For Each objC In ToolbarCol
                CreateXMLFragmentForControl(xmlTextWriter, 0, formActual, objC)
            Next
            xmlTextWriter.WriteEndElement() 'toolbars
        End If

		If StatusbarCol.Count > 0 Then
			xmlTextWriter.WriteStartElement("StatusBars")
			For Each objC In StatusbarCol
                CreateXMLFragmentForControl(xmlTextWriter, 0, formActual, objC)
            Next
            xmlTextWriter.WriteEndElement() ' statusbars
        End If

	End Sub

	''' <summary>
	''' Writes one menu entry and its submenus recursively. The same skip rule as the top level
	''' applies, so the children of a separator are never written.
	''' </summary>
	Private Sub MenuEntryXML(ByVal menuEntry As VBIDE.VBControl, ByRef xmlTextWriter As XmlTextWriter)

        ' Only write out if the Caption is not "-" or Length of Caption is 0

        Dim VBControlname As String = ControlNameGet(menuEntry)
        Dim VBControlCaption = ControlCaptionGet(menuEntry).Trim()

        If (VBControlCaption = "-") Or (VBControlCaption.Length = 0) Then
            Exit Sub
        End If

        xmlTextWriter.WriteStartElement(ObjectTypeName(menuEntry))
        xmlTextWriter.WriteAttributeString("Name", VBControlname)
        xmlTextWriter.WriteAttributeString("Caption", hgutils.ProcessSpecialChars.ReplaceSpecialChars(VBControlCaption))

        If menuEntry.ContainedVBControls.Count > 0 Then
            xmlTextWriter.WriteStartElement("MenuItems")
            Dim mnuObjItem As VBIDE.VBControl
            For Each mnuObjItem In menuEntry.ContainedVBControls
                MenuEntryXML(mnuObjItem, xmlTextWriter)
            Next
            xmlTextWriter.WriteEndElement() ' menuitems
        End If

        xmlTextWriter.WriteEndElement() ' menu

    End Sub


	Friend Function GetComponentHelpContextId(ByVal robjComp As Object, ByVal rfrmActual As Object) As Integer
		' -1 when the property cannot be read or converted.
		Try
			GetComponentHelpContextId = CInt(PropertyValue(robjComp, "HelpContextId"))
		Catch ex As Exception
			GetComponentHelpContextId = -1
		End Try
	End Function

	' Set the given HelpContextId into the given component's HelpContextId property.
	Friend Sub SetComponentHelpContextId(ByVal robjComp As Object, ByVal vlngHelpContextId As Integer)
		' Writes only through the design-time Properties collection; a failure is ignored.
		Try
			robjComp.Properties.Item("HelpContextId").Value = vlngHelpContextId
		Catch ex As Exception
        End Try
    End Sub

	' Obtain a control's HelpContextId property value.
	Private Function GetControlHelpContextId(ByVal robjControl As Object) As Integer
		Try
			GetControlHelpContextId = CInt(PropertyValue(robjControl, "HelpContextId"))
		Catch ex As Exception
			GetControlHelpContextId = -1
		End Try
	End Function

	' Obtain the designer for the given Form Component.
	Friend Function getVbComponentDesigner(ByRef robj As Object) As Object
		Try
			' At runtime the object is its own form.
			If Not _runtime Then
				getVbComponentDesigner = robj.Designer
			Else
				getVbComponentDesigner = robj
			End If
		Catch ex As Exception
			getVbComponentDesigner = Nothing
		End Try
	End Function


	Private Sub GetToolbarButtonRectangleInTwips(ByVal vlngIdx As Integer, ByVal robjComp As Object, ByVal rctl As Object, _
			  ByRef rlngLeft As Integer, ByRef rlngTop As Integer, ByRef rlngWidth As Integer, ByRef rlngHeight As Integer)

		Dim sngConstToMultiplyX, sngConstToMultiplyY As Double
		Dim objR As ObjectRectangle
		Dim lngCtlLeft, lngCtlTop, lngCtlWidth, lngCtlHeight As Integer
		Dim lngTabs As Integer
		Dim lScaleMode As GlobalDefsAndVars.ScaleModeConstants

		lScaleMode = CType(ScaleMode(robjComp), GlobalDefsAndVars.ScaleModeConstants)

		CalcScaleMultipliers(lScaleMode, sngConstToMultiplyX, sngConstToMultiplyY, robjComp)
		GetObjectRectangle(rctl, objR)
		GetControlRectangleInTwips(robjComp, rctl, lngCtlLeft, lngCtlTop, lngCtlWidth, lngCtlHeight)
		' Assume error relates to the ComControl's control not supporting these,
		'  and fall back to default (single) tab.
		On Error Resume Next
		Dim objCtlX As Object

		Dim lngTBCount As Integer
		Dim sngTabHeight As Single
		Dim lngThisTBColumn, lngThisTBRow As Integer
		Dim sngTabWidth As Single

		If Not _runtime Then
			objCtlX = rctl.ControlObject
		Else
			objCtlX = rctl
		End If

		lngTBCount = objCtlX.Buttons.Count
		lngTabs = lngTBCount
		sngTabHeight = objCtlX.ButtonHeight
		lngThisTBColumn = vlngIdx
		lngThisTBRow = 0
		' ButtonWidth is divided by twips per pixel without the scale multiplier, while
		' ButtonHeight gets the multiplier only for controls placed on the form.
		sngTabWidth = objCtlX.ButtonWidth / Screen_TwipsPerPixelX()
		If MyContainerIsForm(rctl) Then
			sngTabHeight = sngTabHeight * sngConstToMultiplyY / Screen_TwipsPerPixelY()
		Else
			sngTabHeight = sngTabHeight / Screen_TwipsPerPixelY()
		End If

		' vlngIdx is 1-based here: button 1 starts at the control's left, and button 3 with a
		' width of 23 starts 46 to its right.
		rlngLeft = ((lngThisTBColumn - 1) * sngTabWidth) + lngCtlLeft
		rlngTop = (lngThisTBRow * sngTabHeight) + lngCtlTop
		rlngHeight = sngTabHeight
		rlngWidth = sngTabWidth

	End Sub

	Private Function ToolbarButtonsCollectionGet(ByVal rctlTab As Object) As Object

		Dim RetValue As New ControlsCollection()
		Dim objCtls As Object = Nothing


		Try
			objCtls = rctlTab.Buttons

			Dim ctl As Object
			For Each ctl In objCtls
				If Not HelpGenUtils.IsIgnoredControlType(ObjectTypeName(ctl)) Then RetValue.Add(ctl)
			Next
		Catch
		End Try
		Return RetValue
	End Function

	' Determine the number of buttons contained in a toolbar control.
	Private Function ToolbarButtonsQtyGet(ByVal rctlTab As Object) As Integer
		Dim objCtlX As Object = Nothing

		Try
			If Not _runtime Then
				objCtlX = rctlTab.ControlObject
			Else
				objCtlX = rctlTab
			End If
			Return objCtlX.Buttons.Count
		Catch
			Return 0 ' No toolbar control, or there is no buttons collection.
		End Try

	End Function

	Private Function FieldsCollectionGet(ByVal vstrObjName As String, _
			  ByVal vstrObjectTypeName As String) As Object

		'*******************************************************
		'*****                                             *****
		'***** Function Name:                              *****
		'*****   FieldsCollectionGet                       *****
		'***** Function Purpose:                           *****
		'*****   Get the set of fields for the table or    *****
		'*****   query named by the vstrTableOrQueryName.  *****
		'*****                                             *****
		'*******************************************************
		FieldsCollectionGet = New Collection

	End Function


	' Create xml fragment for given control
	Friend Sub CreateXMLFragmentForControl(ByRef xmlTextWriter As XmlTextWriter, ByVal intLevel As Integer, _
			ByVal formActual As Object, ByVal TheControl As Object)

		Dim objButton As Object

		Dim intLeft As Integer
		Dim intTop As Integer
		Dim intWidth As Integer
		Dim intHeight As Integer

		Dim strControlType As String
		Dim strControlName As String
		Dim strControlCaption As String

		Dim strOriginalControlTypeName As String
		Dim strNewControlTypeName As String
		Dim strControlDescription As String = String.Empty
		Dim strParentControlName As String = String.Empty

		Dim intThisTabIdx As Integer
		Dim intThisControlIdx As Integer

		Dim t As Integer

		Dim ctlTabLeft, ctlTabTop, ctlTabWidth, ctlTabHeight As Integer
		Dim elementStarted As Boolean = False

		Try
			strControlName = ControlNameGet(TheControl)
			' intLevel is passed ByVal, so this raises the level for this control only. Contained
			' controls are called with the raised value and so end up one level deeper.
			intLevel = intLevel + 1
			strControlCaption = ControlCaptionGet(TheControl)

			strOriginalControlTypeName = ObjectTypeName(formActual)
			strControlType = ObjectTypeName(TheControl)
			strNewControlTypeName = strControlType

			strControlDescription = ControlDescriptionGet(TheControl)

			' Menu separators, whose caption is "-", produce no element at all.
			If strControlCaption = "-" And (strControlType.ToLower = "menu" Or strControlType.ToLower = "mainmenu") Then
				' Do not process a separator.
				Exit Sub
			End If

			GetControlIndexes(TheControl, intThisTabIdx, intThisControlIdx)

			' Obtain twips measures based on scalemode.
			GetControlRectangleInTwips(_projectItem.Component, TheControl, intLeft, intTop, intWidth, intHeight)

			' Only the element name changes; strNewControlTypeName keeps "SSTab" for the
			' OriginalClassName attribute.
			If strControlType = "SSTab" Then
				strControlType = "TabControl"
			End If
            xmlTextWriter.WriteStartElement(strControlType)
            elementStarted = True

            ControlAttributesXML(xmlTextWriter, intLevel, strControlName, strControlCaption, _
                intLeft, intTop, intWidth, intHeight, intThisTabIdx, intThisControlIdx, strControlDescription, "", _
                strParentControlName, strNewControlTypeName, -1)

            Select Case strControlType
                ' Option Compare Text makes these Case labels match regardless of case, so
                ' "Toolbar" matches the "ToolBar" type name that ObjectTypeName produces.
                Case "Toolbar"
                    Dim _ctls As Collection = ToolBarControlsCollectionGet(TheControl).Items
                    If Not _ctls Is Nothing AndAlso _ctls.Count > 0 Then
                        xmlTextWriter.WriteStartElement("Controls")
                        t = 0
                        For Each objButton In _ctls
                            Dim strItemName As String = strControlName & "_" & t
                            Dim strItemCaption As String = GetPropertyValue(objButton, "Caption")
                            Dim ToolTip As String = GetPropertyValue(objButton, "ToolTipText")
                            xmlTextWriter.WriteStartElement("Button")
                            ' Buttons get a built name "<control>_<t>" and a 1-based Index (t +
                            ' 1). Their position and size are written as zeros, and TabIndex -1
                            ' leaves that attribute out.
                            ControlAttributesXML(xmlTextWriter, intLevel + 1, strItemName, strItemCaption, 0, 0, 0, 0, -1, t + 1, ToolTip, "", _
                             strControlName, ObjectTypeName(objButton), -1)
                            t = t + 1
                            xmlTextWriter.WriteEndElement()
                        Next
                        xmlTextWriter.WriteEndElement() ' controls
                    End If

                Case "StatusBar"
                    Dim _ctls As Collection = StatusBarControlsCollectionGet(TheControl).Items
                    If Not _ctls Is Nothing AndAlso _ctls.Count > 0 Then
                        xmlTextWriter.WriteStartElement("Controls")
                        t = 0
                        For Each objButton In _ctls
                            Dim strItemName As String = strControlName & "_" & t
                            Dim strItemCaption As String = GetPropertyValue(objButton, "Text")
                            Dim ToolTip As String = GetPropertyValue(objButton, "ToolTipText")
                            xmlTextWriter.WriteStartElement("Panel")
                            ControlAttributesXML(xmlTextWriter, intLevel + 1, strItemName, strItemCaption, 0, 0, 0, 0, -1, t + 1, ToolTip, "", _
                             strControlName, ObjectTypeName(objButton), -1)
                            t = t + 1
                            xmlTextWriter.WriteEndElement()
                        Next
                        xmlTextWriter.WriteEndElement() ' controls
                    End If


                ' Containers recurse with the raised intLevel, so each child lands one level below
                ' this control.
                Case "Subform", "Subreport", "GroupBox", "Frame", "OptionGroup", "PictureBox", "Panel", "DataGridView", "FormView", "TableLayoutPanel"
                    ' create fragment for contained controls
                    Dim _ctls As Collection = ControlsCollectionGet(TheControl).Items

                    If Not _ctls Is Nothing AndAlso _ctls.Count > 0 Then
                        xmlTextWriter.WriteStartElement("Controls")

                        Dim ctl As Object
                        For Each ctl In _ctls
                            CreateXMLFragmentForControl(xmlTextWriter, intLevel, formActual, ctl)
                        Next

                        xmlTextWriter.WriteEndElement() ' controls
                    End If

                Case "TabControl"

                    Dim tabPages As Integer = TabControlPagesQtyGet(TheControl)

                    If tabPages > 0 Then
                        xmlTextWriter.WriteStartElement("Controls")
                        Dim tabLeftActual As Integer = -1

                        For t = 0 To tabPages - 1
                            ' Set the tab.
                            Dim objPageTabX As Object = TabPageActivate(formActual, TheControl, t)

                            ' TabPageActivate has already made this page active, so the caption is
                            ' read without switching again.
                            strControlCaption = TabPageCaptionGet(TheControl, t, False)

                            Dim tabPageControls As Object = TabPageControlsCollectionGet(TheControl, t).Items

                            strOriginalControlTypeName = ObjectTypeName(objPageTabX)

                            GetControlRectangleInTwips(_projectItem.Component, TheControl, intLeft, intTop, intWidth, intHeight)

                            ' The starting left is taken from the tab control on the first page
                            ' only.
                            If tabLeftActual = -1 Then
                                tabLeftActual = intLeft
                            End If
                            GetControlRectangleInTwips(_projectItem.Component, objPageTabX, intLeft, intTop, intWidth, intHeight)

                            GetControlIndexes(objPageTabX, intThisTabIdx, intThisControlIdx)
                            strControlDescription = ControlDescriptionGet(objPageTabX)

                            Dim ctlTabTabArea As String
                            GetTabPageTabRectangleInTwips(t, _projectItem.Component, TheControl, ctlTabLeft, ctlTabTop, ctlTabWidth, ctlTabHeight)

                            ' The left from GetTabPageTabRectangleInTwips is replaced by a running
                            ' sum that starts at the control's own left, so tabs sit side by side:
                            ' a control left of 10 and a tab width of 100 give lefts 10, 110, 210.
                            ctlTabLeft = tabLeftActual
                            tabLeftActual += ctlTabWidth

                            ctlTabTabArea = ctlTabLeft & "," & ctlTabTop & "," & ctlTabWidth & "," & ctlTabHeight

                            xmlTextWriter.WriteStartElement("Tab")
                            ControlAttributesXML(xmlTextWriter, intLevel + 1, strControlName & "_" & t, strControlCaption, intLeft, intTop, intWidth, intHeight, _
                                    intThisTabIdx, intThisControlIdx, strControlDescription, ctlTabTabArea, "", strOriginalControlTypeName, t)

                            If Not tabPageControls Is Nothing AndAlso tabPageControls.Count > 0 Then
                                xmlTextWriter.WriteStartElement("Controls")
                                For Each tabPageControl As Object In tabPageControls
                                    If HasProperty(tabPageControl, "Left") Then
                                        Dim sngLeft As Single = tabPageControl.Properties("Left").Value
                                        ' SSTab keeps the controls of inactive pages at a negative
                                        ' Left, so only controls with a Left of zero or more,
                                        ' those of the active page, are written under this Tab.
                                        If sngLeft >= 0 Then
                                            CreateXMLFragmentForControl(xmlTextWriter, intLevel + 1, _
                                                 formActual, tabPageControl)
                                        End If
                                    End If
                                Next

                                xmlTextWriter.WriteEndElement() ' controls
                            End If
                            xmlTextWriter.WriteEndElement() ' Tab
                        Next ' tabpage count
                        xmlTextWriter.WriteEndElement() ' Controls
                        ' Leaves the tab control on its first page after all pages were visited.
                        TabPageActivate(formActual, TheControl, 0)
                    End If ' has tabs

            End Select

            xmlTextWriter.WriteEndElement()    ' object

        Catch ex As Exception
            Processor.ReportError(ex)
            ' The control's element is closed, so that the next control is written as its sibling.
            If elementStarted Then xmlTextWriter.WriteEndElement()
        End Try

    End Sub

	' Helper function to put all attributes necessary for control into a collection.
	Private Sub ControlAttributesXML(ByRef xmlTextWriter As XmlTextWriter, ByVal vintLevel As Integer, _
			ByVal vstrControlName As String, ByVal vstrControlCaption As String, ByVal vintLeft As Integer, _
			ByVal vintTop As Integer, ByVal vintWidth As Integer, ByVal vintHeight As Integer, _
			ByVal vintTabIndex As Integer, ByVal vintIndex As Integer, ByVal vstrDescription As String, ByVal vstrTabPageTabArea As String, _
			ByVal vstrParentControlName As String, ByVal vstrOriginalControlTypeName As String, ByVal vintTabPageIndex As Integer)

        xmlTextWriter.WriteAttributeString("Name", vstrControlName)
        ' Text and Caption always carry the same value.
        xmlTextWriter.WriteAttributeString("Text", hgutils.ProcessSpecialChars.ReplaceSpecialChars(vstrControlCaption))
        xmlTextWriter.WriteAttributeString("Caption", hgutils.ProcessSpecialChars.ReplaceSpecialChars(vstrControlCaption))
        xmlTextWriter.WriteAttributeString("Location", vintLeft & ", " & vintTop)
        xmlTextWriter.WriteAttributeString("Size", vintWidth & ", " & vintHeight)

        If Len(vstrTabPageTabArea) > 0 Then
            xmlTextWriter.WriteAttributeString("TabPageTab", vstrTabPageTabArea)
        End If

        ' Callers pass -1 to leave TabIndex, and likewise TabPageIndex, out of the output.
        If vintTabIndex > -1 Then
            xmlTextWriter.WriteAttributeString("TabIndex", vintTabIndex)
        End If

        ' Index is written only above 0, so element 0 of a control array gets no Index attribute;
        ' its Name still carries "(0)".
        If vintIndex > 0 Then
            xmlTextWriter.WriteAttributeString("Index", vintIndex)
        End If

        If Len(vstrDescription) > 0 Then
            xmlTextWriter.WriteAttributeString("Description", hgutils.ProcessSpecialChars.ReplaceSpecialChars(vstrDescription))
        End If

        If Len(vstrParentControlName) > 0 Then
            xmlTextWriter.WriteAttributeString("ParentControlName", vstrParentControlName)
        End If

        If Len(vstrOriginalControlTypeName) > 0 Then
            xmlTextWriter.WriteAttributeString("OriginalClassName", vstrOriginalControlTypeName)
        End If

        If vintLevel > 0 Then
            xmlTextWriter.WriteAttributeString("Level", vintLevel)
        End If

        If vintTabPageIndex > -1 Then
            xmlTextWriter.WriteAttributeString("TabPageIndex", vintTabPageIndex)
        End If

    End Sub

    Private Function ControlDescriptionGet(ByVal TheControl As Object) As String

        Dim description As String = String.Empty

        ' Description is read from the wrapped ControlObject; when it is empty or the read fails,
        ' ToolTipText is used instead.
        Try
            description = TheControl.GetType().InvokeMember("Description", _
                                         BindingFlags.GetProperty _
                                         , Nothing, TheControl.ControlObject, Nothing).ToString

        Catch
        End Try

        If String.IsNullOrEmpty(description) Then
            Try
                description = GetPropertyValue(TheControl, "ToolTipText")
            Catch
            End Try
        End If

        Return description

    End Function

	' Obtain a *property* value for given Component via VB Reflection.
    Friend Function GetPropertyValue(ByVal TheObject As Object, ByVal PropertyName As String) As String

		' Returns an empty string when the property is missing on both the object and its
		' ControlObject, or when its value is Nothing.
		GetPropertyValue = String.Empty

		' First, see if the outer object has the needed property, as is the case with
		' breaking down WinForm Controls.
		Try
            GetPropertyValue = TheObject.GetType().InvokeMember(PropertyName, _
            BindingFlags.GetProperty, Nothing, TheObject, Nothing).ToString
        Catch
        End Try

		' Obtain property value, if exists.
        If String.IsNullOrEmpty(GetPropertyValue) Then
            ' The ControlObject is tried only when the outer object yielded nothing.
            Try
                Dim tmp As Object = TheObject.ControlObject
                If tmp IsNot Nothing Then
                    GetPropertyValue = tmp.GetType().InvokeMember(PropertyName, _
                      BindingFlags.GetProperty, Nothing, tmp, Nothing).ToString
                End If
            Catch
            End Try
        End If

    End Function

    Private Function ToolBarControlsCollectionGet(ByVal TheControl As Object) As ControlsCollection

		Dim RetValue As New ControlsCollection()
		Dim CurrentControl As Object
		Try
			For Each CurrentControl In TheControl.ControlObject.Buttons
				RetValue.Add(CurrentControl)
			Next
		Catch ex As Exception
		End Try
		Return RetValue

	End Function

	Private Function StatusBarControlsCollectionGet(ByVal TheControl As Object) As ControlsCollection

		Dim RetValue As New ControlsCollection()
		Dim CurrentControl As Object
		Try
			For Each CurrentControl In TheControl.ControlObject.Panels
				RetValue.Add(CurrentControl)
			Next
		Catch ex As Exception
		End Try
		Return RetValue

	End Function

End Class
End Namespace
