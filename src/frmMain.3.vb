Imports NorthernApex

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ' *********************************************
    ' component refrences
End Class
