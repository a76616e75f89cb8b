''' <summary>
''' One update location, with its ID, path, type number and description.
''' </summary>
<Serializable()> Public Class UpdatePath
    Public ID As String
    Public Path As String
    Public PathType As Integer 'ExternalWeb,InternalWeb,Driver,Firmware,Software
    Public Description As String
End Class
