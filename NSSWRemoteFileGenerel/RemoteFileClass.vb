Imports System.IO
Imports System.Xml.Serialization

''' <summary>
''' File and folder actions on the server for the remote console: directory listings and
''' policy collections saved as XML files.
''' </summary>
Public Class RemoteFileClass

    ''' <summary>
    ''' RemoteData holds the full names of the files in Filepath that match FilePattern.
    ''' </summary>
    Public Function ReturnRemoteDirFiles(ByVal Filepath As String, ByVal FilePattern As String) As RemoteFileReturnEvent
        Dim Res As New RemoteFileReturnEvent
        Try
            Dim Files() As String = Directory.GetFiles(Filepath, FilePattern)
            Res.Status = True
            Res.RemoteData = Files
            Res.RemoteDataPresent = Files.Length > 0
        Catch ex As Exception
            Res.Status = False
            Res.StatusText = ex.Message
            Res.RemoteDataPresent = False
        End Try
        Return Res
    End Function

    ''' <summary>
    ''' RemoteData holds a FileInfo (name, size, times) for each file in Filepath that matches
    ''' FilePattern.
    ''' </summary>
    Public Function ReturnRemoteDirFilesWithInfo(ByVal Filepath As String, ByVal FilePattern As String) As RemoteFileReturnEvent
        Dim Res As New RemoteFileReturnEvent
        Try
            Dim Files() As FileInfo = New DirectoryInfo(Filepath).GetFiles(FilePattern)
            Res.Status = True
            Res.RemoteData = Files
            Res.RemoteDataPresent = Files.Length > 0
        Catch ex As Exception
            Res.Status = False
            Res.StatusText = ex.Message
            Res.RemoteDataPresent = False
        End Try
        Return Res
    End Function

    Public Function SaveAsPolicyCollection(ByVal Filename As String, ByVal FilePath As String, ByVal PolicyCollection As EventActionCollection) As RemoteFileReturnEvent
        Dim Res As New RemoteFileReturnEvent
        Try
            Dim PolicySer As New XmlSerializer(GetType(EventActionCollection))
            Using str As New FileStream(Path.Combine(FilePath, Filename), FileMode.Create)
                PolicySer.Serialize(str, PolicyCollection)
            End Using
            Res.Status = True
            Res.StatusText = "Policy saved"
        Catch ex As Exception
            Res.Status = False
            Res.StatusText = "Failed to save policy " & ex.Message
        End Try
        Res.RemoteDataPresent = False
        Return Res
    End Function

    ''' <summary>
    ''' RemoteData holds the EventActionCollection read from the file.
    ''' </summary>
    Public Function OpenPolicyCollection(ByVal Filename As String, ByVal FilePath As String) As RemoteFileReturnEvent
        Dim Res As New RemoteFileReturnEvent
        Try
            Dim PolicySer As New XmlSerializer(GetType(EventActionCollection))
            Using str As New FileStream(Path.Combine(FilePath, Filename), FileMode.Open)
                Res.RemoteData = PolicySer.Deserialize(str)
            End Using
            Res.Status = True
            Res.RemoteDataPresent = True
        Catch ex As Exception
            Res.Status = False
            Res.StatusText = "Failed to open policy " & ex.Message
            Res.RemoteDataPresent = False
        End Try
        Return Res
    End Function
End Class
