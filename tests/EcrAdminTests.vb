Imports System.IO
Imports Velvero.MTMSTools
Imports Xunit

''' <summary>
''' Each test starts a Host around application 20900 and drives it through console lines of the form
''' "&lt;application&gt; &lt;command&gt; [data]". Answers begin with "-&gt; " and a status, and the
''' server log records each routed command as "Server: &lt;from&gt; -&gt; &lt;to&gt; command
''' &lt;n&gt; -&gt; &lt;status&gt;".
''' </summary>
Public Class EcrAdminTests

    ''' <summary>
    ''' Data folder of application 20900: the parameter tests expect Language.xml to be written to
    ''' it and read back from it.
    ''' </summary>
    Private Shared ReadOnly sEcrFolder As String = Path.Combine(Host.Base, "ApplicationData_20900")

    ''' <summary>
    ''' Builds a console line that sends command 5001 to 20900, with the payload laid out as the TMS
    ''' application builds it for 5001: the application ID, then the file name and the content, each
    ''' appended as a variable-length field, hex-encoded after the hex: prefix. Passing another ID
    ''' or name lets the tests reach the refusal paths.
    ''' </summary>
    Private Shared Function ParameterFile(ByVal iApp As Integer, ByVal sName As String, ByVal sContent As String) As String
        Dim oBytes As New ByteArray
        oBytes.Append(iApp)
        oBytes.AppendVar(sName)
        oBytes.AppendVar(sContent)
        Return "20900 5001 hex:" & GeneralConvert.Bytes2Hex(oBytes.ArrayGet)
    End Function

    <Fact>
    Public Sub ParametersComeFromTheTmsOnRequestAndOnSchedule()
        Using oHost As New Host
            ' Command 100 asks for parameters at once. The TMS (application 2) first gets the name
            ' list with 5000, then pushes each listed file found beside the server as 20900_<name>
            ' with 5001, so both commands must appear in the log.
            Assert.Contains("-> OK", oHost.Run("20900 100"))
            Assert.Contains("Server: 2 -> 20900 command 5000 -> OK", oHost.Log)
            Assert.Contains("Server: 2 -> 20900 command 5001 -> OK", oHost.Log)
        End Using

        ' Without language messages and with FirstUseInstall off, the request is scheduled.
        For Each sDir As String In Directory.GetDirectories(Host.Base, "ApplicationData_*")
            ' Deleting every ApplicationData_* folder drops the Language.xml the first host
            ' seeded. The empty 20900 folder is then recreated and kept with bKeepData, so the
            ' second host starts with no messages.
            Directory.Delete(sDir, True)
        Next
        Directory.CreateDirectory(sEcrFolder)
        Using oHost As New Host(sEcr:="FirstUseInstall=False", bKeepData:=True)
            ' Registration with the TMS (command 5) still happens at start, even though the
            ' parameter request is deferred.
            Assert.Contains("Server: 20900 -> 2 command 5 -> OK", oHost.Log)
            ' Amount 0 is refused with code 3, but with no messages loaded the text is the bare
            ' key XMLFailed instead of Invalid request.
            Assert.Contains("<Status Code=""3"" Text=""XMLFailed"" />", oHost.Run(StartRequest("1", "0", "0")))
            ' Job 1 is not yet due at Now, so it must not have run; two minutes later it is due
            ' and reports True.
            oHost.Server.RunScheduler(Now)
            Assert.DoesNotContain("Server: job 1", oHost.Log)
            oHost.Server.RunScheduler(Now.AddMinutes(2))
            Assert.Contains("Server: job 1 -> True", oHost.Log)
            ' Once job 1 has fetched Language.xml, the same refusal carries its real text.
            Assert.Contains("<Status Code=""3"" Text=""Invalid request"" />", oHost.Run(StartRequest("1", "0", "0")))
            Assert.True(File.Exists(Path.Combine(sEcrFolder, "Language.xml")))
        End Using
    End Sub

    <Fact>
    Public Sub EndOfDayReportsWhatTheTerminalApproved()
        Using oHost As New Host
            ' A purchase (code 0) of 1500 and a refund (code 1) of 400 are both approved, since
            ' they are below the terminal's default DeclineAbove of 100000; the terminal keeps
            ' them under its card name.
            oHost.Run(StartRequest("1", "1500", "0"))
            oHost.Run(StartRequest("2", "400", "1"))
            ' Command 101 runs end of day: the terminal returns one record per card with counts
            ' and sums, then clears them, giving payments 1500, refunds 400 and 1 + 1 = 2
            ' transactions. Assert.Matches takes a regex, so " +" allows any run of padding
            ' spaces.
            Assert.Contains("-> OK", oHost.Run("20900 101"))
            Assert.Matches("PAYMENTS SUM +1500", oHost.Log)
            Assert.Matches("REFUNDS SUM +400", oHost.Log)
            Assert.Matches("TOTAL TRANSACTIONS +2", oHost.Log)

            ' With the end-of-day time at 00:00, job 2 is due at the scheduler run one second
            ' ahead. EndOfDayOK=2 counts the manual run above and this scheduled one.
            oHost.Run("set 20900 endofdaytime 00:00")
            oHost.Server.RunScheduler(Now.AddSeconds(1))
            Assert.Contains("Server: job 2 -> True", oHost.Log)
            Assert.Contains("EndOfDayOK=2", oHost.Run("stats 20900"))
        End Using
    End Sub

    <Fact>
    Public Sub OfflineUploadAndBankParametersRunOnTheTerminal()
        Using oHost As New Host
            ' Commands 102 (offline upload) and 103 (bank parameters) each send the terminal a
            ' payment packet of type 9 or 8. The terminal answers both with result 0 and no card
            ' data, and logs the type it got.
            Assert.Contains("-> OK", oHost.Run("20900 102"))
            Assert.Contains("Offline transactions send OK", oHost.Log)
            Assert.Contains("-> OK", oHost.Run("20900 103"))
            Assert.Contains("GetBankParameters OK", oHost.Log)
            Assert.Contains("Terminal transaction type 8", oHost.Log)

            ' With TerminalAppId 0 the ECR has no registered terminal connection, so the upload
            ' fails before any packet reaches the terminal.
            oHost.Run("set 20900 TerminalAppId 0")
            Assert.Contains("-> Status_FAILED", oHost.Run("20900 102"))
            Assert.Contains("Terminal connection not registered", oHost.Log)
        End Using
    End Sub

    <Fact>
    Public Sub LoyaltyCardRegistrationNeedsItsData()
        Using oHost As New Host
            ' A complete loyalty card message is accepted; command 261 with an empty BonusRq, or
            ' with text that is not XML, answers Status_FAILED.
            Assert.Contains("-> OK", oHost.Run(BonusCard("20900", "3", "CARD")))
            Assert.Contains("-> Status_FAILED", oHost.Run("20900 261 <BonusRq />"))
            Assert.Contains("-> Status_FAILED", oHost.Run("20900 261 no xml"))
        End Using
    End Sub

    <Fact>
    Public Sub ParameterFileListAndWriteTakeOnlyThisApplicationsLanguageFile()
        Using oHost As New Host
            ' Command 5000 takes a 4-byte application ID (000051A4 is 20900) and answers the file
            ' names as length-prefixed strings: 00 00 00 0C is 12, the length of Language.xml.
            ' Three bytes give InvalidParameter, and ID 1 gives NotAvailable because it is not
            ' this application.
            Assert.Contains("-> OK " & ChrW(0) & ChrW(0) & ChrW(0) & ChrW(12) & "Language.xml", oHost.Run("20900 5000 hex:000051A4"))
            Assert.Contains("-> Status_InvalidParameter", oHost.Run("20900 5000 hex:0051A4"))
            Assert.Contains("-> Status_NotAvailable", oHost.Run("20900 5000 hex:00000001"))

            ' The seed file lies beside the server as 20900_Language.xml; changing one text shows
            ' whether the written copy is the one loaded.
            Dim sFile As String = File.ReadAllText(Path.Combine(Host.Base, "20900_Language.xml")).Replace("Invalid request", "Bad request")
            ' Writing the file through 5001 stores it in the data folder and reloads the messages,
            ' so the very next refusal already shows Bad request.
            Assert.Contains("-> OK", oHost.Run(ParameterFile(20900, "Language.xml", sFile)))
            Assert.Contains("Bad request", File.ReadAllText(Path.Combine(sEcrFolder, "Language.xml")))
            Assert.Contains("Text=""Bad request""", oHost.Run(StartRequest("1", "0", "0")))

            ' Only Language.xml for 20900 is taken: another name gives InvalidParameter and
            ' another ID NotAvailable. Content that does not parse as XML gives FAILED and is
            ' counted under LoadMessagesFailed.
            Assert.Contains("-> Status_InvalidParameter", oHost.Run(ParameterFile(20900, "Other.xml", sFile)))
            Assert.Contains("-> Status_NotAvailable", oHost.Run(ParameterFile(1, "Language.xml", sFile)))
            Assert.Contains("-> Status_FAILED", oHost.Run(ParameterFile(20900, "Language.xml", "<Messages")))
            Assert.Contains("LoadMessagesFailed=1", oHost.Run("stats 20900"))
        End Using
    End Sub

    <Fact>
    Public Sub UpdateCommandsAndCommandsWithoutATerminalAnswer()
        Using oHost As New Host
            ' These commands answer OK on 20900 alone, and 5005 answers NotAvailable; none of them
            ' reaches the terminal, which the absence of any Terminal command line checks.
            For Each sCommand As String In {"5002", "5003", "5004", "5006", "5007", "5009"}
                Assert.Contains("-> OK", oHost.Run("20900 " & sCommand))
            Next
            Assert.Contains("-> Status_NotAvailable", oHost.Run("20900 5005"))
            Assert.Contains("-> Status_UnknownCommand", oHost.Run("20900 999"))
            Assert.DoesNotContain("Terminal command", oHost.Log)

            ' With the extensions, cancel and magstripe go to the terminal.
            oHost.Run("set 20900 UseExtensions True")
            ' The terminal answers commands 250 and 255 with OK and no data, so both succeed once
            ' they are routed to it.
            Assert.Contains("-> OK", oHost.Run("20900 5006"))
            Assert.Contains("-> OK", oHost.Run("20900 5007"))
            Assert.Contains("Terminal command 250", oHost.Log)
            Assert.Contains("Terminal command 255", oHost.Log)
        End Using
    End Sub

    <Fact>
    Public Sub SetLanguageReloadsTheTexts()
        Using oHost As New Host
            ' After switching to fi, the refused request shows the bare key XMLFailed, as when no
            ' messages are loaded; switching back to en restores Invalid request.
            Assert.Contains("-> OK", oHost.Run("20900 5008 fi"))
            Assert.Contains("Text=""XMLFailed""", oHost.Run(StartRequest("1", "0", "0")))
            Assert.Contains("-> OK", oHost.Run("20900 5008 en"))
            Assert.Contains("Text=""Invalid request""", oHost.Run(StartRequest("1", "0", "0")))
        End Using
    End Sub

    <Fact>
    Public Sub FirstUseInstallationChoosesAndRegistersTheTerminal()
        ' Install.dat in the ECR data folder records the application ID of the chosen terminal.
        Dim sInstall As String = Path.Combine(sEcrFolder, "Install.dat")
        Using oHost As New Host(sEcr:="InstallationDone=False")
            ' RunAsync is needed because the request waits on the installation question. AnswerTo
            ' answers it, and btnIPOS2 declines, so the request ends NotAvailable and nothing is
            ' written.
            Dim oAnswer = oHost.RunAsync(StartRequest("1", "100", "0"))
            AnswerTo("Welcome. Install the payment terminal now?", "btnIPOS2")
            Assert.Contains("-> Status_NotAvailable", oAnswer.Result)
            Assert.False(File.Exists(sInstall))

            oAnswer = oHost.RunAsync(StartRequest("1", "100", "0"))
            ' Accepting with btnIPOS1 writes 20902 to Install.dat and sends 6001 to the terminal,
            ' 6003 to 20903 and 20002 to application 0. The request answers code 30 while the
            ' server restarts, and the next request then runs normally.
            AnswerTo("Welcome. Install the payment terminal now?", "btnIPOS1")
            Assert.Contains("<Status Code=""30"" Text=""MTMS server is restarting"" />", oAnswer.Result)
            Assert.Equal("20902", File.ReadAllText(sInstall))
            Assert.Contains("Server: 20900 -> 20902 command 6001 -> OK", oHost.Log)
            Assert.Contains("Server: 20900 -> 20903 command 6003 -> OK", oHost.Log)
            Assert.Contains("Server: 20900 -> 0 command 20002 -> OK", oHost.Log)
            Assert.Contains("<Status Code=""0"" Text=""OK"" />", oHost.Run(StartRequest("2", "100", "0")))
        End Using

        ' A second start finds Install.dat and asks nothing.
        Using oHost As New Host(sEcr:="InstallationDone=False", bKeepData:=True)
            ' With Install.dat kept from the first host, the terminal gets 6000 where the first
            ' run sent 6001, 20903 still gets 6003, and no command 1002 is logged.
            Assert.Contains("<Status Code=""30""", oHost.Run(StartRequest("3", "100", "0")))
            Assert.Contains("Server: 20900 -> 20902 command 6000 -> OK", oHost.Log)
            Assert.Contains("Server: 20900 -> 20903 command 6003 -> OK", oHost.Log)
            Assert.DoesNotContain("command 1002", oHost.Log)
        End Using
    End Sub

    <Fact>
    Public Sub SettingsAndStatsGoThroughTheConsole()
        Using oHost As New Host
            ' get and set address settings by name in any letter case, so endofdaytime and
            ' EndOfDayTime are the same. set answers True on success and False for a name the
            ' application does not have.
            Assert.Equal("20902", oHost.Run("get 20900 TerminalAppId"))
            Assert.Equal("20903", oHost.Run("get 20900 GuiAppId"))
            Assert.Equal("20900", oHost.Run("get 20900 applicationid"))
            Assert.Equal("AppECR", oHost.Run("get 20900 shortname"))
            Assert.Equal("True", oHost.Run("set 20900 endofdaytime 22:30"))
            Assert.Equal("22:30", oHost.Run("get 20900 EndOfDayTime"))
            Assert.Equal("True", oHost.Run("set 20900 polldelay 10"))
            Assert.Equal("10", oHost.Run("get 20900 PollDelay"))
            Assert.Equal("False", oHost.Run("set 20900 NoSuchSetting 1"))
            ' list shows each setting with its value, here WaitMutexTimeout at its default of
            ' 3000. The counters are read both by get ... stats and by the stats command; the
            ' unknown command 999 raises UnknownCommand to 1.
            Assert.Contains("WaitMutexTimeout=3000", oHost.Run("list 20900"))
            Assert.Contains("BonusQuestion=False", oHost.Run("get 20900 stats"))
            oHost.Run("20900 999")
            Assert.Contains("UnknownCommand=1", oHost.Run("stats 20900"))
        End Using
    End Sub

    <Fact>
    Public Sub ServerStartSeedsTheLanguageAndServerStopRefusesCommands()
        Using oHost As New Host
            ' Starting the server seeds Language.xml into the data folder; after Stop, both 20900
            ' and 20903 refuse commands with NotAvailable.
            Assert.True(File.Exists(Path.Combine(sEcrFolder, "Language.xml")))
            Assert.Equal("True", oHost.Run("get 20900 running"))
            oHost.Stop()
            Assert.Contains("-> Status_NotAvailable", oHost.Run("20900 101"))
            Assert.Contains("-> Status_NotAvailable", oHost.Run("20903 1"))
        End Using
    End Sub

End Class
