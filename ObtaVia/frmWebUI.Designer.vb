Imports NSWMI

Partial Class frmWebUI
    Inherits System.Windows.Forms.Form

    Friend WebBrowser1 As System.Windows.Forms.WebBrowser
End Class
