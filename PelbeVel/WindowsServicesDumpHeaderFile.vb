''' <summary>
''' Describes one service dump file without holding its records.
''' </summary>
<Serializable()> Public Class WindowsServicesDumpHeaderFile
    Public Filename As String 'Orginal Filename
    Public FileDatetime As DateTime 'File originated dateTime
    Public ServicesCount As Integer 'Records in this file
    Public Description As String 'Description, can be writen on webgui about services

End Class
