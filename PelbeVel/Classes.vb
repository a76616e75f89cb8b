''' <summary>
''' Callback signature that receives one message as a string argument.
''' </summary>
Public Delegate Sub MessageArrivedHandler(ByVal msg As String)
