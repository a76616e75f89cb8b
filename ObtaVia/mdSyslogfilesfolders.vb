Imports System.Net.Sockets
Imports System.IO
Imports Microsoft
Imports System.Reflection

Module mdSyslogfilesfolders

    Public mEvents As EventLog
    ''' <summary>
    ''' Despite its name, mPath holds the executing Assembly object, not a path string.
    ''' </summary>
    Public mPath As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly
    Public fs As FileStream

    Public AppPath As String

    ''' <summary>
    ''' Creates the folder only when it is missing. All errors are swallowed, so callers cannot tell
    ''' whether the folder exists afterwards.
    ''' </summary>
    Public Sub CheckCreateFolder(ByVal folder As String)
        Try
            'Skal der tjekkes eller oprettes nyt directory???
            If Directory.Exists(folder) = False Then
                CreateFolder(folder)
            End If
        Catch ex As Exception

        End Try
    End Sub

    Public Sub CreateFolder(ByVal Folder As String)
        Try
            ' CreateDirectory also creates any missing parent folders. Any error it raises is
            ' swallowed.
            Directory.CreateDirectory(Folder)
        Catch ex As Exception

        End Try
    End Sub

    Public Function CheckFolder(ByVal Folder As String) As Boolean
        Try
            If Directory.Exists(Folder) = True Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception

        End Try
    End Function

    Public Function CheckFileExist(ByVal FileExist As String) As Boolean
        Try
            If File.Exists(FileExist) = True Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Counts both files and subfolders that match the pattern. A missing folder, no matches or an
    ''' error all fall through without a Return, which yields the Integer default of 0.
    ''' </summary>
    Public Function getFileCount(ByVal FileFolder As String, ByVal FilePattern As String) As Integer
        Try
            Dim intSearchCount As Integer

            If Directory.Exists(FileFolder) = True Then
                Dim list As String()

                list = Directory.GetFileSystemEntries(FileFolder, FilePattern)
                intSearchCount = list.Length

                If intSearchCount > 0 Then
                    Return intSearchCount
                End If
            End If
        Catch ex As Exception

        End Try

    End Function

End Module
