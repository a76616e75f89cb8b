''' <summary>
''' Inventory record for one computer's system summary, holding name, domain, memory, vendor, model,
''' domain role and processor counts, tied to a device by deviceID.
''' </summary>
<Serializable()> Public Class Asset_HW_ComputerSystem
    Public deviceID As String
    Public Name As String
    Public Domain As String
    Public PhysicalMemory As Long
    Public Manufacturer As String
    Public Model As String
    Public DomainRole As String
    Public LogicalProcessors As Integer
    Public Cores As Integer
End Class
