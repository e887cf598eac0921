Imports System.IO
Imports System.Windows.Forms
Imports Xunit

Public Class GuiTests

    <Fact>
    Public Sub StartStopCloseAndMaximizeTheTransactionWindow()
        Using oHost As New Host(sGui:="DebugMode=True")
            Assert.Contains("-> OK", oHost.Run("20903 1"))
            Assert.Equal("Transaction in progress", Host.Text("lblDisplayInfo"))
            Assert.Contains("-> OK", oHost.Run("20903 3"))
            Assert.Equal("", Host.Text("lblDisplayInfo"))
            Assert.Contains("-> OK", oHost.Run("20903 6004"))
            Assert.Contains("SetFormState MAXIMIZED", oHost.Log)
            Assert.Contains("-> OK", oHost.Run("20903 2"))
            Host.WaitFor(Function() Host.Window("ClientDialog") Is Nothing)
        End Using
    End Sub

End Class
