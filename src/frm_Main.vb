' Declares a Windows Forms form with no members of its own beyond those inherited from Form.
Option Strict Off
Option Explicit On 

Public Class frm_Main
    Inherits System.Windows.Forms.Form


End Class
