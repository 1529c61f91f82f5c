VERSION 5.00
Object = "{831FDD16-0C5C-11D2-A9FC-0000F8754DA1}#2.0#0"; "MSCOMCTL.OCX"
Object = "{BDC217C8-ED16-11CD-956C-0000C04E4C0A}#1.1#0"; "TABCTL32.OCX"
Begin VB.Form frmMain 
   Caption         =   "Customer"
   ClientHeight    =   5400
   ClientLeft      =   60
   ClientTop       =   630
   ClientWidth     =   7200
   LinkTopic       =   "Form1"
   ScaleHeight     =   5400
   ScaleWidth      =   7200
   StartUpPosition =   3  'Windows Default
   Begin MSComctlLib.Toolbar Toolbar1 
      Align           =   1  'Align Top
      Height          =   630
      Left            =   0
      TabIndex        =   0
      Top             =   0
      Width           =   7200
      _ExtentX        =   12700
      _ExtentY        =   1111
      ButtonWidth     =   1032
      ButtonHeight    =   1005
      Appearance      =   1
      _Version        =   393216
      BeginProperty Buttons {66833FE8-8583-11D1-B16A-00C0F0283628} 
         NumButtons      =   2
         BeginProperty Button1 {66833FEA-8583-11D1-B16A-00C0F0283628} 
            Caption         =   "Open"
            Key             =   "open"
            Object.ToolTipText     =   "Open a customer"
         EndProperty
         BeginProperty Button2 {66833FEA-8583-11D1-B16A-00C0F0283628} 
            Caption         =   "Save"
            Key             =   "save"
            Object.ToolTipText     =   "Save the customer"
         EndProperty
      EndProperty
   End
   Begin MSComctlLib.StatusBar StatusBar1 
      Align           =   2  'Align Bottom
      Height          =   375
      Left            =   0
      TabIndex        =   1
      Top             =   5025
      Width           =   7200
      _ExtentX        =   12700
      _ExtentY        =   661
      _Version        =   393216
      BeginProperty Panels {8E3867A5-8586-11D1-B16A-00C0F0283628} 
         NumPanels       =   2
         BeginProperty Panel1 {8E3867AB-8586-11D1-B16A-00C0F0283628} 
            Text            =   "Ready"
            TextSave        =   "Ready"
            Object.ToolTipText     =   "State of the form"
         EndProperty
         BeginProperty Panel2 {8E3867AB-8586-11D1-B16A-00C0F0283628} 
            Text            =   "New"
            TextSave        =   "New"
            Object.ToolTipText     =   "Current record"
         EndProperty
      EndProperty
   End
   Begin VB.Frame Frame2 
      Caption         =   "Details"
      Height          =   2800
      Left            =   3540
      TabIndex        =   17
      Top             =   600
      Width           =   3600
      Begin TabDlg.SSTab SSTab1 
         Height          =   2475
         Left            =   60
         TabIndex        =   11
         Top             =   200
         Width           =   3480
         _ExtentX        =   6138
         _ExtentY        =   4366
         _Version        =   393216
         Tabs            =   3
         TabsPerRow      =   3
         TabHeight       =   520
         TabCaption(0)   =   "General"
         Tab(0).ControlEnabled=   -1  'True
         Tab(0).Control(0)=   "Label3"
         Tab(0).Control(1)=   "txtEmail"
         Tab(0).ControlCount=   2
         TabCaption(1)   =   "Address"
         Tab(1).ControlEnabled=   0   'False
         Tab(1).Control(0)=   "Label4"
         Tab(1).Control(1)=   "txtStreet"
         Tab(1).ControlCount=   2
         TabCaption(2)   =   "Options"
         Tab(2).ControlEnabled=   0   'False
         Tab(2).Control(0)=   "chkNews"
         Tab(2).ControlCount=   1
         Begin VB.CheckBox chkNews 
            Caption         =   "Send &newsletter"
            Height          =   255
            Left            =   -74880
            TabIndex        =   16
            Top             =   480
            Width           =   2055
         End
         Begin VB.TextBox txtStreet 
            Height          =   315
            Left            =   -73800
            TabIndex        =   15
            Top             =   420
            Width           =   2160
         End
         Begin VB.Label Label4 
            Caption         =   "&Street:"
            Height          =   255
            Left            =   -74880
            TabIndex        =   14
            Top             =   480
            Width           =   975
         End
         Begin VB.TextBox txtEmail 
            Height          =   315
            Left            =   1200
            TabIndex        =   13
            Top             =   420
            Width           =   2160
         End
         Begin VB.Label Label3 
            Caption         =   "&E-mail:"
            Height          =   255
            Left            =   120
            TabIndex        =   12
            Top             =   480
            Width           =   975
         End
      End
   End
   Begin VB.Frame Frame1 
      Caption         =   "Gender"
      Height          =   1095
      Left            =   120
      TabIndex        =   8
      Top             =   2160
      Width           =   3255
      Begin VB.OptionButton Option1 
         Caption         =   "F&emale"
         Height          =   255
         Index           =   1
         Left            =   240
         TabIndex        =   10
         Top             =   660
         Width           =   1335
      End
      Begin VB.OptionButton Option1 
         Caption         =   "&Male"
         Height          =   255
         Index           =   0
         Left            =   240
         TabIndex        =   9
         Top             =   300
         Value           =   -1  'True
         Width           =   1335
      End
   End
   Begin VB.ComboBox cboCountry 
      Height          =   315
      Left            =   1440
      Style           =   2  'Dropdown List
      TabIndex        =   7
      Top             =   1620
      Width           =   1935
   End
   Begin VB.CommandButton cmdCancel 
      Cancel          =   -1  'True
      Caption         =   "Cancel"
      Height          =   375
      Left            =   5820
      TabIndex        =   18
      Top             =   4440
      Width           =   1215
   End
   Begin VB.CommandButton cmdOK 
      Caption         =   "OK"
      Default         =   -1  'True
      Height          =   375
      Left            =   4440
      TabIndex        =   17
      Top             =   4440
      Width           =   1215
   End
   Begin VB.TextBox txtLastName 
      Height          =   315
      Left            =   1440
      TabIndex        =   5
      Top             =   1200
      Width           =   1935
   End
   Begin VB.TextBox txtFirstName 
      Height          =   315
      Left            =   1440
      TabIndex        =   3
      Top             =   780
      Width           =   1935
   End
   Begin VB.Label Label5 
      Caption         =   "&Country:"
      Height          =   255
      Left            =   120
      TabIndex        =   6
      Top             =   1680
      Width           =   1215
   End
   Begin VB.Label Label2 
      Caption         =   "&Last name:"
      Height          =   255
      Left            =   120
      TabIndex        =   4
      Top             =   1260
      Width           =   1215
   End
   Begin VB.Label Label1 
      Caption         =   "&First name:"
      Height          =   255
      Left            =   120
      TabIndex        =   2
      Top             =   840
      Width           =   1215
   End
   Begin VB.Menu mnuFile 
      Caption         =   "&File"
      Begin VB.Menu mnuFileOpen 
         Caption         =   "&Open..."
      End
      Begin VB.Menu mnuFileSep 
         Caption         =   "-"
      End
      Begin VB.Menu mnuFileExit 
         Caption         =   "E&xit"
      End
   End
   Begin VB.Menu mnuView 
      Caption         =   "&View"
      Begin VB.Menu mnuViewBars 
         Caption         =   "&Toolbars"
         Begin VB.Menu mnuViewBarsStandard 
            Caption         =   "&Standard"
            Checked         =   -1  'True
         End
         Begin VB.Menu mnuViewBarsStatus 
            Caption         =   "Status &Bar"
         End
      End
   End
End
Attribute VB_Name = "frmMain"
Attribute VB_GlobalNameSpace = False
Attribute VB_Creatable = False
Attribute VB_PredeclaredId = True
Attribute VB_Exposed = False
Option Explicit

Private Sub cmdCancel_Click()
    Unload Me
End Sub

Private Sub cmdOK_Click()
    Unload Me
End Sub

Private Sub mnuFileExit_Click()
    Unload Me
End Sub
