''' <summary>
''' Declares an empty public class with no fields, methods or events.
''' </summary>
Public Class SyslogFilesClass

End Class
