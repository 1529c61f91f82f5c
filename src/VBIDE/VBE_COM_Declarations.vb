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
    <DispId(100)>
    ReadOnly Property Caption As <MarshalAs(UnmanagedType.BStr)> String
    <DispId(106)>
    Property Visible As Boolean
    <DispId(109)>
    Property WindowState As vbext_WindowState
    <DispId(111)>
    Sub SetFocus()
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

<Guid("0002E152-0000-0000-C000-000000000046")>
<TypeIdentifier("ef404e00-eda6-101a-8daf-00dd010f7ebb", "VBIDE.vbext_DisconnectMode")>
Public Enum vbext_DisconnectMode As Integer
    vbext_dm_HostShutdown = 0
    vbext_dm_UserClosed = 1
End Enum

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
End Namespace
