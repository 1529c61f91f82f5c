Imports System.Runtime.InteropServices

Namespace VBIDE
'From VBE.TLB
'Pattern is to declare all enums as of the original form
'But to declare only those interfaces we need methods, properties or event handlers actually defined in the class for, to reduce the
'necessary COM declarations that match only current products/versions

<ComImport> _
<TypeIdentifier> _
<Guid("0002E11B-0000-0000-C000-000000000046")> _
Public Interface VBForm
    ''' <summary>
    ''' Returns the form's controls as an interface pointer; Count and the enumerator are then
    ''' reached through the VBControls declaration below.
    ''' </summary>
    <DispId(47)>
    ReadOnly Property VBControls As <MarshalAs(UnmanagedType.Interface)> VBControls
End Interface


''' <summary>
''' TypeIdentifier with this Guid makes the runtime treat this local declaration as the VBIDE
''' interface itself, so the Guid must stay exactly as in the type library.
''' </summary>
<ComImport> _
<Guid("0002E10E-0000-0000-C000-000000000046")> _
<TypeIdentifier> _
Public Interface Window
    ''' <summary>
    ''' Each DispId must equal the number in the type library; a different number reaches another
    ''' member or fails at call time.
    ''' </summary>
    <DispId(99)>
    Sub Close()
    ''' <summary>
    ''' Marshalled as a BSTR, so the caption arrives as a managed String; no setter is declared, so
    ''' code can only read it.
    ''' </summary>
    <DispId(100)>
    ReadOnly Property Caption As <MarshalAs(UnmanagedType.BStr)> String
    <DispId(106)>
    Property Visible As Boolean
    ''' <summary>
    ''' Reads and writes vbext_WindowState values, which cross as plain Integers; a number outside 0
    ''' to 2 still passes through but equals no named member.
    ''' </summary>
    <DispId(109)>
    Property WindowState As vbext_WindowState
    <DispId(111)>
    Sub SetFocus()
    ''' <summary>
    ''' The window handle comes back as a 32-bit Integer; code that needs an IntPtr must convert it.
    ''' </summary>
    <DispId(120)>
    ReadOnly Property HWnd As Integer
End Interface


''' <summary>
''' The parameter order, types and marshalling must match the click event as declared by the host;
''' handled and CancelDefault are ByRef as in that event.
''' </summary>
<TypeIdentifier("ef404e00-eda6-101a-8daf-00dd010f7ebb", "VBIDE._dispCommandBarControlEvents_ClickEventHandler")>
Public Delegate Sub _dispCommandBarControlEvents_ClickEventHandler(<[In], MarshalAs(UnmanagedType.IDispatch)> ByVal CommandBarControl As Object, <[In]> ByRef handled As Boolean, <[In]> ByRef CancelDefault As Boolean)

''' <summary>
''' This signature must match the AfterCloseFile event exactly, or the handler cannot be bound to
''' it.
''' </summary>
<TypeIdentifier("ef404e00-eda6-101a-8daf-00dd010f7ebb", "VBIDE._dispVBFileControlEvents_AfterCloseFileEventHandler")>
Public Delegate Sub _dispVBFileControlEvents_AfterCloseFileEventHandler(<[In], MarshalAs(UnmanagedType.Interface)> ByVal VBProject As VBProject, <[In]> ByVal FileType As vbext_FileType, <[In], MarshalAs(UnmanagedType.BStr)> ByVal FileName As String, <[In]> ByVal WasDirty As Boolean)

''' <summary>
''' These values cross COM as plain integers, so each member must keep its type-library number.
''' </summary>
<TypeIdentifier("ef404e00-eda6-101a-8daf-00dd010f7ebb", "VBIDE.vbext_ConnectMode")>
<Guid("0002E10C-0000-0000-C000-000000000046")>
Public Enum vbext_ConnectMode As Integer
    vbext_cm_AfterStartup = 0
    vbext_cm_Startup = 1
    vbext_cm_External = 2
End Enum

''' <summary>
''' Received as RemoveMode by OnDisconnection, where a handler branching on it sees 0 for
''' vbext_dm_HostShutdown and 1 for vbext_dm_UserClosed.
''' </summary>
<Guid("0002E152-0000-0000-C000-000000000046")>
<TypeIdentifier("ef404e00-eda6-101a-8daf-00dd010f7ebb", "VBIDE.vbext_DisconnectMode")>
Public Enum vbext_DisconnectMode As Integer
    vbext_dm_HostShutdown = 0
    vbext_dm_UserClosed = 1
End Enum

''' <summary>
''' Values run from 0 through 12 without gaps and arrive as FileType in the AfterCloseFile handler;
''' for example, a FileType of 2 compares equal to vbext_ft_Class.
''' </summary>
<Guid("0002E150-0000-0000-C000-000000000046")>
<TypeIdentifier("ef404e00-eda6-101a-8daf-00dd010f7ebb", "VBIDE.vbext_FileType")>
Public Enum vbext_FileType As Integer
    vbext_ft_Form = 0
    vbext_ft_Module = 1
    vbext_ft_Class = 2
    vbext_ft_Project = 3
    vbext_ft_Exe = 4
    vbext_ft_Frx = 5
    vbext_ft_Res = 6
    vbext_ft_UserControl = 7
    vbext_ft_PropertyPage = 8
    vbext_ft_DocObject = 9
    vbext_ft_Binary = 10
    vbext_ft_GroupProject = 11
    vbext_ft_Designers = 12
End Enum

<Guid("0002E110-0000-0000-C000-000000000046")>
<TypeIdentifier("ef404e00-eda6-101a-8daf-00dd010f7ebb", "VBIDE.vbext_WindowState")>
Public Enum vbext_WindowState As Integer
    vbext_ws_Normal = 0
    vbext_ws_Minimize = 1
    vbext_ws_Maximize = 2
End Enum
''' <summary>
''' The host reaches these four callbacks by DispIds 1 to 4; each custom argument is a SAFEARRAY of
''' VARIANTs passed ByRef, so it appears as a System.Array of Objects.
''' </summary>
<ComImport> _
<TypeIdentifier> _
<Guid("8CDE9A34-5A6E-11D1-9B16-00A0C90F2744")> _
Public Interface IDTExtensibility
    ''' <summary>
    ''' VBInst arrives as a plain IDispatch Object; casting it to VBE gives typed access to
    ''' projects, windows, events and command bars.
    ''' </summary>
    <DispId(1)>
    Sub OnConnection(<[In], MarshalAs(UnmanagedType.IDispatch)> ByVal VBInst As Object, <[In]> ByVal ConnectMode As vbext_ConnectMode, <[In], MarshalAs(UnmanagedType.Interface)> ByVal AddInInst As AddIn, <[In], MarshalAs(UnmanagedType.SafeArray, SafeArraySubType:=VarEnum.VT_VARIANT)> ByRef custom As System.Array)
    <DispId(2)>
    Sub OnDisconnection(<[In]> ByVal RemoveMode As vbext_DisconnectMode, <[In], MarshalAs(UnmanagedType.SafeArray, SafeArraySubType:=VarEnum.VT_VARIANT)> ByRef custom As System.Array)
    <DispId(3)>
    Sub OnAddInsUpdate(<[In], MarshalAs(UnmanagedType.SafeArray, SafeArraySubType:=VarEnum.VT_VARIANT)> ByRef custom As System.Array)
    <DispId(4)>
    Sub OnStartupComplete(<[In], MarshalAs(UnmanagedType.SafeArray, SafeArraySubType:=VarEnum.VT_VARIANT)> ByRef custom As System.Array)
End Interface

''' <summary>
''' Declares no members, so an AddIn reference can be stored and handed on, but nothing can be
''' called on it through this declaration.
''' </summary>
<ComImport> _
<TypeIdentifier> _
<Guid("DA936B62-AC8B-11D1-B6E5-00A0C90F2744")> _
Public Interface AddIn
End Interface

<ComImport> _
<TypeIdentifier> _
<Guid("DA936B63-AC8B-11D1-B6E5-00A0C90F2744")> _
Public Interface Addins
    ''' <summary>
    ''' Update is the only member declared on the add-ins collection.
    ''' </summary>
    <DispId(2)>
    Sub Update()
End Interface

<ComImport> _
<TypeIdentifier> _
<Guid("0002E166-0000-0000-C000-000000000046")> _
Public Interface VBE
    <DispId(107)>
    ReadOnly Property VBProjects As <MarshalAs(UnmanagedType.Interface)> VBProjects
    ''' <summary>
    ''' Returned as IDispatch because no command bar interface is declared here, so code using it
    ''' must bind late; its controls are passed as plain Objects to Events.CommandBarEvents.
    ''' </summary>
    <DispId(108)>
    ReadOnly Property CommandBars As <MarshalAs(UnmanagedType.IDispatch)> Object
    <DispId(110)>
    ReadOnly Property Windows As <MarshalAs(UnmanagedType.Interface)> Windows
    <DispId(111)>
    ReadOnly Property Events As <MarshalAs(UnmanagedType.Interface)> Events
    <DispId(126)>
    ReadOnly Property MainWindow As <MarshalAs(UnmanagedType.Interface)> Window
    <DispId(143)>
    ReadOnly Property Addins As <MarshalAs(UnmanagedType.Interface)> Addins
End Interface

<ComImport> _
<TypeIdentifier> _
<Guid("0002E167-0000-0000-C000-000000000046")> _
Public Interface Events
    ''' <summary>
    ''' A parameterised property: each call passes one command bar control and returns an event
    ''' source whose Click event is tied to that control.
    ''' </summary>
    <DispId(203)>
    ReadOnly Property CommandBarEvents(<[In], MarshalAs(UnmanagedType.IDispatch)> ByVal CommandBarControl As Object) As <MarshalAs(UnmanagedType.Interface)> CommandBarEvents
    ''' <summary>
    ''' Same pattern keyed by project: the returned source raises AfterCloseFile with the VBProject
    ''' passed in as its first argument.
    ''' </summary>
    <DispId(208)>
    ReadOnly Property FileControlEvents(<[In], MarshalAs(UnmanagedType.Interface)> ByVal VBProject As VBProject) As <MarshalAs(UnmanagedType.Interface)> FileControlEvents
End Interface

<ComImport> _
<TypeIdentifier> _
<Guid("0002E131-0000-0000-C000-000000000046")> _
Public Interface CommandBarEvents
    ''' <summary>
    ''' Declared as a .NET event so handlers attach with AddHandler and detach with RemoveHandler,
    ''' using the delegate above.
    ''' </summary>
    Event Click As _dispCommandBarControlEvents_ClickEventHandler
End Interface

<ComImport> _
<TypeIdentifier> _
<Guid("0002E18B-0000-0000-C000-000000000046")> _
Public Interface FileControlEvents
    Event AfterCloseFile As _dispVBFileControlEvents_AfterCloseFileEventHandler
End Interface

<ComImport> _
<TypeIdentifier> _
<Guid("0002E16A-0000-0000-C000-000000000046")> _
Public Interface Windows
    ''' <summary>
    ''' DispId -4 is DISPID_NEWENUM; exposing it as GetEnumerator lets For Each walk the collection,
    ''' with each item coming back as Object that must be cast.
    ''' </summary>
    <DispId(-4)>
    Function GetEnumerator() As IEnumerator
End Interface

<ComImport> _
<TypeIdentifier> _
<Guid("0002E165-0000-0000-C000-000000000046")> _
Public Interface VBProjects
    <DispId(10)>
    ReadOnly Property Count As Integer
    ''' <summary>
    ''' Returns the project interface directly, so no enumeration is needed to reach the start
    ''' project.
    ''' </summary>
    <DispId(11)>
    ReadOnly Property StartProject As <MarshalAs(UnmanagedType.Interface)> VBProject
    <DispId(-4)>
    Function GetEnumerator() As IEnumerator
End Interface

<ComImport> _
<TypeIdentifier> _
<Guid("0002E160-0000-0000-C000-000000000046")> _
Public Interface VBProject
    ''' <summary>
    ''' HelpFile can be both read and set, unlike Name and FileName below.
    ''' </summary>
    <DispId(110)>
    Property HelpFile As <MarshalAs(UnmanagedType.BStr)> String
    <DispId(119)>
    ReadOnly Property VBComponents As <MarshalAs(UnmanagedType.Interface)> VBComponents
    <DispId(121)>
    ReadOnly Property Name As <MarshalAs(UnmanagedType.BStr)> String
    ''' <summary>
    ''' Saved is read-only, whereas IsDirty below can also be set.
    ''' </summary>
    <DispId(123)>
    ReadOnly Property Saved As Boolean
    <DispId(131)>
    ReadOnly Property FileName As <MarshalAs(UnmanagedType.BStr)> String
    <DispId(133)>
    Property IsDirty As Boolean
    <DispId(135)>
    Sub SaveAs(<[In], MarshalAs(UnmanagedType.BStr)> ByVal FileName As String)
End Interface

<ComImport> _
<TypeIdentifier> _
<Guid("0002E162-0000-0000-C000-000000000046")> _
Public Interface VBComponents
    ''' <summary>
    ''' DispId 0 marks Item as the default member; the index crosses as a VARIANT, so an Integer or
    ''' a String boxed into Object reaches the host with its own type.
    ''' </summary>
    <DispId(0)>
    Function Item(<[In], MarshalAs(UnmanagedType.Struct)> ByVal index As Object) As <MarshalAs(UnmanagedType.Interface)> VBComponent
    <DispId(-4)>
    Function GetEnumerator() As IEnumerator
End Interface

<ComImport> _
<TypeIdentifier> _
<Guid("0002E164-0000-0000-C000-000000000046")> _
Public Interface VBComponent
    ''' <summary>
    ''' The default member is indexed by a 16-bit Short, so callers pass the index as Short;
    ''' FileCount below is also a Short.
    ''' </summary>
    <DispId(0)>
    Default ReadOnly Property FileNames(<[In]> ByVal index As Short) As <MarshalAs(UnmanagedType.BStr)> String
    <DispId(1)>
    ReadOnly Property FileCount As Short
    <DispId(2)>
    Sub SaveAs(<[In], MarshalAs(UnmanagedType.BStr)> ByVal FileName As String)
    <DispId(3)>
    Property IsDirty As Boolean
    <DispId(5)>
    ReadOnly Property VBE As <MarshalAs(UnmanagedType.Interface)> VBE
    <DispId(8)>
    ReadOnly Property Properties As <MarshalAs(UnmanagedType.Interface)> Properties
    ''' <summary>
    ''' Returned as IDispatch, so members of the designer object can only be reached by late
    ''' binding.
    ''' </summary>
    <DispId(9)>
    ReadOnly Property Designer As <MarshalAs(UnmanagedType.IDispatch)> Object
    ''' <summary>
    ''' Declared as a function rather than a property, so it is called with parentheses and returns
    ''' a Window interface.
    ''' </summary>
    <DispId(10)>
    Function DesignerWindow() As <MarshalAs(UnmanagedType.Interface)> Window
    <DispId(12)>
    Sub Activate()
    <DispId(13)>
    Sub Reload()
End Interface

<ComImport> _
<TypeIdentifier> _
<Guid("0002E188-0000-0000-C000-000000000046")> _
Public Interface Properties
    ''' <summary>
    ''' Item is the default member and takes a VARIANT index, just like VBComponents.Item.
    ''' </summary>
    <DispId(0)>
    Function Item(<[In], MarshalAs(UnmanagedType.Struct)> ByVal index As Object) As <MarshalAs(UnmanagedType.Interface)> [Property]
End Interface

''' <summary>
''' Brackets are needed because Property is a VB keyword.
''' </summary>
<ComImport> _
<TypeIdentifier> _
<Guid("0002E18C-0000-0000-C000-000000000046")> _
Public Interface [Property]
    ''' <summary>
    ''' Value crosses as a VARIANT, so reading it yields a boxed Object whose runtime type depends
    ''' on the property; assigning it writes back through the same DispId.
    ''' </summary>
    <DispId(0)>
    Property Value As <MarshalAs(UnmanagedType.Struct)> Object
End Interface

<ComImport> _
<TypeIdentifier> _
<Guid("0002E119-0000-0000-C000-000000000046")> _
Public Interface VBControls
    <DispId(10)>
    ReadOnly Property Count As Integer
    <DispId(-4)>
    Function GetEnumerator() As IEnumerator
End Interface

<ComImport> _
<TypeIdentifier> _
<Guid("0002E117-0000-0000-C000-000000000046")> _
Public Interface VBControl
    <DispId(2)>
    ReadOnly Property Properties As <MarshalAs(UnmanagedType.Interface)> Properties
    <DispId(13)>
    ReadOnly Property ControlObject As <MarshalAs(UnmanagedType.IDispatch)> Object
    <DispId(14)>
    ReadOnly Property Container As <MarshalAs(UnmanagedType.IDispatch)> Object
    ''' <summary>
    ''' Returns the controls nested in this one as another VBControls, so a walk over a form's
    ''' controls can recurse through containers.
    ''' </summary>
    <DispId(15)>
    ReadOnly Property ContainedVBControls As <MarshalAs(UnmanagedType.Interface)> VBControls
End Interface

''' <summary>
''' Numbering starts at 1, not 0, and runs to 11 without gaps; a zero value still converts to this
''' enum but equals no member.
''' </summary>
<TypeIdentifier("ef404e00-eda6-101a-8daf-00dd010f7ebb", "VBIDE.vbext_ComponentType")>
<Guid("0002E151-0000-0000-C000-000000000046")>
Public Enum vbext_ComponentType As Integer
    vbext_ct_StdModule = 1
    vbext_ct_ClassModule = 2
    vbext_ct_MSForm = 3
    vbext_ct_ResFile = 4
    vbext_ct_VBForm = 5
    vbext_ct_VBMDIForm = 6
    vbext_ct_PropPage = 7
    vbext_ct_UserControl = 8
    vbext_ct_DocObject = 9
    vbext_ct_RelatedDocument = 10
    vbext_ct_ActiveXDesigner = 11
End Enum
End Namespace
