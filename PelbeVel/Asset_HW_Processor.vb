''' <summary>
''' Inventory record for one processor, with name, description, core count, data width, clock speed,
''' and status as a number and text.
''' </summary>
<Serializable()> Public Class Asset_HW_Processor
    Public deviceID As String
    Public Index As Integer
    Public Name As String
    Public Description As String
    Public Cores As Integer
    Public DataWidth As Integer
    Public ClockSpeed As Integer
    Public Status As Integer
    Public StatusString As String
End Class
