Imports System.Windows.Forms
Imports Xunit

' The server's screens are built and shown (under Xvfb in CI).
Public Class ScreenTests

    ''' <summary>
    ''' Walks the control tree depth-first, each parent's Text before its children's, so captions
    ''' nested in panels or group boxes are found too.
    ''' </summary>
    Private Shared Function Texts(Parent As Control) As List(Of String)
        Dim Found As New List(Of String)
        For Each Child As Control In Parent.Controls
            Found.Add(Child.Text)
            Found.AddRange(Texts(Child))
        Next
        Return Found
    End Function

    <Fact>
    Public Sub ServerConsoleAndWebUIAreShownWithTheirControls()
        Using Host As New Form, Console As New ObtaVia.serverConsole, WebUI As New ObtaVia.frmWebUI
            Host.Controls.Add(Console)
            Host.Show()
            WebUI.Show()
            ' Pumps pending window messages so both forms finish showing before Visible is
            ' checked.
            Application.DoEvents()
            Assert.True(Console.Visible)
            Assert.True(WebUI.Visible)
            ' The set only needs these four captions somewhere in the console's tree.
            Assert.Subset(New HashSet(Of String)(Texts(Console)), New HashSet(Of String) From {"Server Settings", "Database Settings", "Events by day", "Database Writing"})
        End Using
    End Sub

End Class
