' Declares an empty Windows Forms form; everything it does comes from the inherited Form class.
Option Strict Off
Option Explicit On 
Public Class frm_Ftp
    Inherits System.Windows.Forms.Form


End Class
