VERSION 5.00
Begin VB.UserControl ctlPicker 
   ClientHeight    =   495
   ClientLeft      =   0
   ClientTop       =   0
   ClientWidth     =   4200
   ScaleHeight     =   495
   ScaleWidth      =   4200
   Begin VB.CommandButton cmdPick 
      Caption         =   "..."
      Height          =   315
      Left            =   3720
      TabIndex        =   2
      Top             =   90
      Width           =   375
   End
   Begin VB.TextBox txtValue 
      Height          =   315
      Left            =   1080
      TabIndex        =   1
      Top             =   90
      Width           =   2535
   End
   Begin VB.Label lblValue 
      Caption         =   "&Value:"
      Height          =   255
      Left            =   120
      TabIndex        =   0
      Top             =   120
      Width           =   855
   End
End
Attribute VB_Name = "ctlPicker"
Attribute VB_GlobalNameSpace = False
Attribute VB_Creatable = True
Attribute VB_PredeclaredId = False
Attribute VB_Exposed = False
Option Explicit

Public Event Pick()

Private Sub cmdPick_Click()
    RaiseEvent Pick
End Sub
