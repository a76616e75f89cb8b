' Reads and writes the server configuration as XML with an XmlSerializer for
' ServerConfigurationClass. Loading replaces mdConfig.ServerConfiguration. Saving overwrites the
' file and reports either success or the error text in a SettingsStatus.
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Xml.Serialization
Imports PelbeVel

Public Module GlobalServerConfiguration

    ''' <summary>
    ''' A missing file, or one that fails to deserialize, leaves the current configuration untouched
    ''' and reports no error.
    ''' </summary>
    Sub LoadServerConfigurationFromDisk(ByRef mypath As String)
        Try
            If System.IO.File.Exists(mypath) Then

                Dim mySerial As New System.Xml.Serialization.XmlSerializer(GetType(ServerConfigurationClass))
                Using myFile As New System.IO.FileStream(mypath, IO.FileMode.Open)
                    Dim mySavedsettings As ServerConfigurationClass
                    mySavedsettings = CType(mySerial.Deserialize(myFile), ServerConfigurationClass)
                    mdConfig.ServerConfiguration = mySavedsettings
                End Using
                mySerial = Nothing
            End If
        Catch ex As Exception

        End Try
    End Sub

    Public Function SaveServerConfigurationToDisk(ByRef mypath As String, ByRef mySettings As ServerConfigurationClass) As PelbeVel.SettingsStatus
        Dim mySettingsReturn As New SettingsStatus()
        Try

            Dim mySerial As New System.Xml.Serialization.XmlSerializer(GetType(ServerConfigurationClass))
            ' FileMode.Create replaces any existing file at the path.
            Using myFile As New System.IO.FileStream(mypath, IO.FileMode.Create, IO.FileAccess.ReadWrite)

                mySerial.Serialize(myFile, mySettings)
                mySettingsReturn.Status = True
                mySettingsReturn.StatusText = "Serverconfiguration Saved Succesfull"
                Return mySettingsReturn
            End Using
        Catch ex As Exception
            mySettingsReturn.Status = False
            mySettingsReturn.StatusText = "Error when writing ServerConfigurationToDisk " & ex.Message
            Return mySettingsReturn
        Finally
            ' Runs after the returned reference has been taken, so the caller still gets the
            ' status object.
            mySettingsReturn = Nothing
        End Try

    End Function

End Module
