''' <summary>
''' A running process in a VMware guest.
''' </summary>
<Serializable()> Public Class vmProcessInfo
End Class
