''' <summary>
''' Declares the public serverConsole class, which has no members.
''' </summary>
Public Class serverConsole


End Class
