Imports System.IO
Imports System.Windows.Forms
Imports Xunit

''' <summary>
''' Each test drives the GUI application 20903 through server commands and through clicks on its
''' window. It checks label texts, enabled states and the shared log. The log also shows what the
''' GUI sent on to the ECR application 20900.
''' </summary>
Public Class GuiTests

    <Fact>
    Public Sub StartStopCloseAndMaximizeTheTransactionWindow()
        ' The sGui pairs become attributes on the 20903 Settings element before the server starts,
        ' and Dispose at the end of Using stops the server and waits for its windows to close.
        Using oHost As New Host(sGui:="DebugMode=True")
            ' Run returns the server's reply line, and the status follows "-> ", so tests match
            ' the status part only.
            Assert.Contains("-> OK", oHost.Run("20903 1"))
            Assert.Equal("Transaction in progress", Host.Text("lblDisplayInfo"))
            Assert.True(Host.Enabled("btn5"))
            Assert.Contains("-> OK", oHost.Run("20903 6004"))
            Assert.Contains("SetFormState MAXIMIZED", oHost.Log)
            ' Click only posts the click to the window thread and returns at once, so the effect
            ' is polled for in the log instead of asserted at once.
            Host.Click("btn5")
            Host.WaitFor(Function() oHost.Log.Contains("Server: 20903 -> 20900 command 5006 -> OK"))
            Assert.Contains("-> OK", oHost.Run("20903 3"))
            Assert.Equal("Waiting for POS", Host.Text("lblDisplayInfo"))
            Assert.Contains("-> OK", oHost.Run("20903 2"))
            ' The dialog closes on its own thread after command 2, so the test polls until the
            ' dialog field is empty.
            Host.WaitFor(Function() Host.Window("ClientDialog") Is Nothing)
        End Using
    End Sub

    <Fact>
    Public Sub QuestionAnswersTheChoiceTheInputOrATimeout()
        Using oHost As New Host
            ' Execute blocks until the question is answered or times out, so it runs on another
            ' thread while the test clicks. btnIPOS2 picks the second selection, Id 6.
            Dim oAnswer = oHost.RunAsync(Question("Go on?", "10000", "<Selection Id=""5"" Text=""Yes"" /><Selection Id=""6"" Text=""No"" />"))
            AnswerTo("Go on?", "btnIPOS2")
            ' Result blocks until the server call has returned.
            Assert.Contains("-> OK", oAnswer.Result)
            Assert.Contains("SelectionId=""6""", oAnswer.Result)

            oAnswer = oHost.RunAsync(Question("Code", "10000", "<Input Length=""4"" />"))
            ' Both the confirm button and the input box must be enabled first, because Host.Click
            ' ignores a disabled control.
            Host.WaitFor(Function() Host.Enabled("btnIPOS1") AndAlso Host.Enabled("txtInput"))
            Host.Click("btnKey1")
            Host.Click("btnKey2")
            Host.Click("btnIPOS1")
            Assert.Contains("InputText=""12""", oAnswer.Result)

            ' No one answers within the 300 timeout, so the synchronous Run returns Status_FAILED,
            ' and the choice button is disabled again afterwards.
            Assert.Contains("-> Status_FAILED", oHost.Run(Question("Anyone?", "300", "<Selection Id=""1"" Text=""Yes"" />")))
            Assert.False(Host.Enabled("btnIPOS1"))
            ' A bare request at this point gets Status_TerminalBusy and leaves btn1 enabled.
            Assert.Contains("-> Status_TerminalBusy", oHost.Run("20903 1002 <DialogRq>"))
            Assert.True(Host.Enabled("btn1"))
        End Using
    End Sub

    <Fact>
    Public Sub DisplayTextIsShownForItsTimeOrAtOnce()
        Using oHost As New Host(sGui:="DisplayTimer=0.1")
            oHost.Run("20903 1")
            ' A D message with a Timeout shows its text in lblDisplay and enables btn8.
            Assert.Contains("-> OK", oHost.Run("20903 1004 <DialogRq><Data CmdType=""D"" Timeout=""100"" DisplayText=""Hello"" /></DialogRq>"))
            Assert.Equal("Hello", Host.Text("lblDisplay"))
            Assert.True(Host.Enabled("btn8"))
            ' The helper's message has EventId 0 swapped for 100257. With that event the text is
            ' shown but btn8 is disabled.
            Assert.Contains("-> OK", oHost.Run("20903 1004 " & Velvero.MTMSClientTools.DialogMessage.DialogText("Insert card", 0).Replace("EventId=""0""", "EventId=""100257""")))
            Assert.Equal("Insert card", Host.Text("lblDisplay"))
            Assert.False(Host.Enabled("btn8"))
            Assert.Contains("-> OK", oHost.Run("20903 1004 <DialogRq><Data CmdType=""D"" DisplayText=""Bye"" /></DialogRq>"))
            ' An A message after a D message without a Timeout leaves the A text on show.
            Assert.Contains("-> OK", oHost.Run("20903 1004 <DialogRq><Data CmdType=""A"" DisplayText=""Wait"" /></DialogRq>"))
            Assert.Equal("Wait", Host.Text("lblDisplay"))
            ' A request with no Data element fails.
            Assert.Contains("-> Status_FAILED", oHost.Run("20903 1004 <DialogRq />"))
        End Using
    End Sub

    <Fact>
    Public Sub BonusCardIsPassedOnToTheEcr()
        Using oHost As New Host
            ' This sends "20903 261 <BonusRq>" with IssuerId 4, BAN "BAN4" and UsageName "CARD".
            ' The log proves that 261 was forwarded to 20900.
            Assert.Contains("-> OK", oHost.Run(BonusCard("20903", "4", "CARD")))
            Assert.Contains("Server: 20903 -> 20900 command 261 -> OK", oHost.Log)
            Assert.Contains("-> OK", oHost.Run("20903 1101 loyalty note"))
            Assert.Contains("loyalty note", oHost.Log)
        End Using
    End Sub

    <Fact>
    Public Sub LanguageIsReloadedAndTheLanguageButtonSwitchesIt()
        Using oHost As New Host
            oHost.Run("20903 3")
            Assert.Equal("End of day", Host.Text("btn1"))
            ' A set on a known setting replies "True". The new language only shows after command
            ' 5008 and the next command 3.
            Assert.Equal("True", oHost.Run("set 20903 Language fi"))
            Assert.Contains("-> OK", oHost.Run("20903 5008"))
            oHost.Run("20903 3")
            Assert.Equal("EndOfDay", Host.Text("btn1"))

            ' btn7 switches the texts back and also sends 5008 to 20900.
            Host.Click("btn7")
            Host.WaitFor(Function() Host.Text("btn1") = "End of day")
            Assert.Contains("Server: 20903 -> 20900 command 5008 -> OK", oHost.Log)

            ' The data folder is fresh for each Host, so removing Language.xml leaves 5008 with
            ' nothing to load.
            File.Delete(Path.Combine(Host.Base, "ApplicationData_20903", "Language.xml"))
            Assert.Contains("-> Status_FAILED", oHost.Run("20903 5008"))
        End Using
    End Sub

    <Fact>
    Public Sub TerminalApplicationBringsItsGuiFile()
        Using oHost As New Host
            Dim sGui As String = Path.Combine(Host.Base, "ApplicationData_20903", "Gui.xml")
            ' Command 6003 with an application ID must write Gui.xml again and store that ID as
            ' TerminalAppId. A non-numeric argument fails.
            File.Delete(sGui)
            Assert.Contains("-> OK", oHost.Run("20903 6003 20902"))
            Assert.True(File.Exists(sGui))
            Assert.Equal("20902", oHost.Run("get 20903 TerminalAppId"))
            Assert.Contains("-> Status_FAILED", oHost.Run("20903 6003 terminal"))
        End Using
    End Sub

    <Fact>
    Public Sub ConfiguredButtonsRunTheirActionsByState()
        Using oHost As New Host
            oHost.Run("20903 3")
            ' In the state after command 3, btn1 sends 101, reports "Ready" and stays enabled, and
            ' btn3 sends 103.
            Host.Click("btn1")
            Host.WaitFor(Function() Host.Text("lblMessage") = "Ready")
            Assert.Contains("Server: 20903 -> 20900 command 101 -> OK", oHost.Log)
            Assert.True(Host.Enabled("btn1"))
            Host.Click("btn3")
            Host.WaitFor(Function() oHost.Log.Contains("Server: 20903 -> 20900 command 103 -> OK"))
            ' With the ECR's TerminalAppId at 0, btn2 reports "Failed" and btn4 stays disabled.
            oHost.Run("set 20900 TerminalAppId 0")
            Host.Click("btn2")
            Host.WaitFor(Function() Host.Text("lblMessage") = "Failed")
            Assert.False(Host.Enabled("btn4"))

            oHost.Run("20903 1")
            Assert.False(Host.Enabled("btn1"))
            ' This only passes if command 1 enabled btn4, since clicks on disabled buttons do
            ' nothing.
            Host.Click("btn4")
            Host.WaitFor(Function() Host.Text("lblMessage") = "Magstripe opened")
            Assert.False(Host.Enabled("btn4"))

            ' A question open leaves only the cancel button.
            Dim oAnswer = oHost.RunAsync(Question("Wait", "2000", "<Selection Id=""1"" Text=""Yes"" />"))
            Host.WaitFor(Function() Host.Enabled("btnIPOS1"))
            Assert.False(Host.Enabled("btn4"))
            Assert.Equal("Cancel", Host.Text("btn5"))
            ' The cancel sends 5006 while the question stays open. The later answer still
            ' completes the pending call with OK.
            Host.Click("btn5")
            Host.WaitFor(Function() oHost.Log.Contains("Server: 20903 -> 20900 command 5006 -> OK"))
            Host.Click("btnIPOS1")
            Assert.Contains("-> OK", oAnswer.Result)

            oHost.Run("20903 3")
            ' btn6 in the waiting state closes the dialog.
            Host.Click("btn6")
            Host.WaitFor(Function() Host.Window("ClientDialog") Is Nothing)
        End Using
    End Sub

    <Fact>
    Public Sub KeypadTypesPagesDeletesAndClears()
        Using oHost As New Host
            Dim oAnswer = oHost.RunAsync(Question("Code", "10000", "<Input Length=""6"" />"))
            Host.WaitFor(Function() Host.Enabled("btnIPOS1") AndAlso Host.Enabled("txtInput"))
            Host.Click("btnKey1")
            ' BtnFunc3 pages the keys. One press turns btnKey1 into "A", and two more presses
            ' bring back "1".
            Host.Click("BtnFunc3")
            Assert.Equal("A", Host.Text("btnKey1"))
            Host.Click("btnKey1")
            Assert.Equal("1A", Host.Text("txtInput"))
            Host.Click("BtnFunc3")
            Host.Click("BtnFunc3")
            Assert.Equal("1", Host.Text("btnKey1"))
            Host.Click("BtnFunc4")
            Assert.Equal("1", Host.Text("btnKey1"))
            ' BtnFunc1 drops the last character ("1A" becomes "1"), and BtnFunc2 clears the field.
            Host.Click("BtnFunc1")
            Assert.Equal("1", Host.Text("txtInput"))
            Host.Click("BtnFunc2")
            Assert.Equal("", Host.Text("txtInput"))
            Host.Click("btnKey3")
            Host.Click("btnIPOS1")
            Assert.Contains("InputText=""3""", oAnswer.Result)
        End Using
    End Sub

    <Fact>
    Public Sub KioskPopUpShowsTheTextAndItsPicturesCancelAndClose()
        ' Unattended with UsePopUp makes command 1 open the KioskPopUp window. Its controls are
        ' reached by passing that window name.
        Using oHost As New Host(sGui:="Unattended=True;UsePopUp=True")
            Assert.Contains("-> OK", oHost.Run("20903 1"))
            Host.WaitFor(Function() oHost.Log.Contains("PopUp_Load"))
            Assert.Contains("-> OK", oHost.Run("20903 1004 <DialogRq><Data CmdType=""D"" Timeout=""100"" DisplayText=""Pay here"" /></DialogRq>"))
            Assert.Equal("Pay here", Host.UI(Function(f) Host.Ctl(f, "lblDisplay").Text, "KioskPopUp"))
            ' pbCancel sends 5006 to 20900, and pbClose removes the pop-up.
            Host.Click("pbCancel", "KioskPopUp")
            Host.WaitFor(Function() oHost.Log.Contains("Server: 20903 -> 20900 command 5006 -> OK"))
            Host.Click("pbClose", "KioskPopUp")
            Host.WaitFor(Function() Host.Window("KioskPopUp") Is Nothing)
        End Using
    End Sub

    <Fact>
    Public Sub SettingsStatsStartAndStop()
        Using oHost As New Host(sGui:="LoadOnStartUp=True")
            ' LoadOnStartUp opens the dialog with no command sent, and Gui.xml is already written.
            Host.WaitFor(Function() Host.Window("ClientDialog") IsNot Nothing)
            Assert.True(File.Exists(Path.Combine(Host.Base, "ApplicationData_20903", "Gui.xml")))
            Assert.Equal("AppGUI", oHost.Run("get 20903 shortname"))
            Assert.Equal("True", oHost.Run("set 20903 UITimeout 5000"))
            Assert.Equal("5000", oHost.Run("get 20903 UITimeout"))
            ' An unknown setting name makes set reply "False".
            Assert.Equal("False", oHost.Run("set 20903 NoSuchSetting 1"))
            Assert.Contains("PopUpFont=Arial", oHost.Run("list 20903"))
            ' Command 9999 has no handler, and stats counts it as UnknownCommand=1.
            oHost.Run("20903 9999")
            Assert.Contains("UnknownCommand=1", oHost.Run("stats 20903"))
            ' After Stop every command replies Status_NotAvailable. The Dispose that follows calls
            ' Stop again, which returns at once.
            oHost.Stop()
            Assert.Contains("-> Status_NotAvailable", oHost.Run("20903 1"))
        End Using
    End Sub

End Class
