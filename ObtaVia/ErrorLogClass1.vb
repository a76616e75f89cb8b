' Declares an empty class with no members.
Option Strict Off
Option Explicit On
Public Class ErrorLogClass1
End Class
