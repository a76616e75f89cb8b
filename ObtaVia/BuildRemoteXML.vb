Imports System.ServiceModel


''' <summary>
''' Has no members; instances carry no state beyond what Object provides.
''' </summary>
Public Class BuildRemoteXML



End Class
