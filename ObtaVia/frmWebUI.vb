''' <summary>
''' Declares the frmWebUI class with no members of its own.
''' </summary>
Public Class frmWebUI
End Class
