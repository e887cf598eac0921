Imports Xunit

''' <summary>
''' Payment tests send StartRequest messages to 20900, which drives the GUI application 20903 and
''' sends the payment to the terminal 20902. The assertions read the XML answer, the server log and
''' the terminal's own log lines.
''' </summary>
Public Class EcrPaymentTests

    <Fact>
    Public Sub CardPaymentRunsOnTheTerminalForEveryTransactionCode()
        Using oHost As New Host
            Dim sAnswer As String = oHost.Run(StartRequest("1234", "1500", "0"))
            Assert.Contains("-> OK <xLiteRs Cmd=""Start"" PosSeqNumber=""7"">", sAnswer)
            Assert.Contains("<Status Code=""0"" Text=""OK"" />", sAnswer)
            ' The approved answer carries both receipts: the customer copy masks the terminal's
            ' default card number 5413330089010012 down to its last four digits (****0012), and
            ' the other copy prints it in full.
            Assert.Contains("CARD ****0012", sAnswer)
            Assert.Contains("CARD 5413330089010012", sAnswer)
            Assert.Contains("Amount=""1500""", sAnswer)
            ' During the payment, 20900 sends the GUI commands 1 and 3, and the terminal logs the
            ' type and amount it decoded.
            Assert.Contains("Server: 20900 -> 20903 command 1 -> OK", oHost.Log)
            Assert.Contains("Server: 20900 -> 20903 command 3 -> OK", oHost.Log)
            Assert.Contains("Terminal transaction type 0 amount 1500", oHost.Log)

            ' Code 1 reaches the terminal as type 5, named REFUND on its receipt. The terminal
            ' logs the request's tags, where receipt number 1235 appears as the 3 bytes 001235 of
            ' tag 9F990A.
            sAnswer = oHost.Run(StartRequest("1235", "700", "1"))
            Assert.Contains("REFUND", sAnswer)
            Assert.Contains("<Status Code=""0"" Text=""OK"" />", sAnswer)
            Assert.Contains("9F990A [3] 001235", oHost.Log)

            ' POS code, terminal type and the request's other attributes
            Dim arrCodes As String(,) = {{"4", "3", "CashBack=""300"""}, {"300", "19", ""}, {"301", "20", ""}, {"400", "15", ""},
                                         {"401", "2", "TransactionData=""00AB"""}, {"402", "18", "TransactionData=""00AB"""}, {"403", "16", "TransactionData=""00AB"""}}
            ' Each row sends 900 with one POS code and checks the terminal type it becomes; for
            ' example, code 4 with CashBack 300 becomes type 3. Receipts 2000 + i keep the rows
            ' from matching each other in the duplicate check, and 900 stays below DeclineAbove,
            ' so every row is approved.
            For i As Integer = 0 To arrCodes.GetUpperBound(0)
                sAnswer = oHost.Run(StartRequest(CStr(2000 + i), "900", arrCodes(i, 0), arrCodes(i, 2)))
                Assert.Contains("<Status Code=""0"" Text=""OK"" />", sAnswer)
                Assert.Contains("Terminal transaction type " & arrCodes(i, 1) & " amount 900", oHost.Log)
            Next
            ' The extra attributes themselves show up in the log, so they travel with the request.
            Assert.Contains("CashBack=""300""", oHost.Log)
            Assert.Contains("TransactionData=""00", oHost.Log)
        End Using
    End Sub

    <Fact>
    Public Sub RefusedInputAnswersXMLFailedAndUnreadableXmlFails()
        Using oHost As New Host
            ' Each row is amount, POS code and extra attributes: a zero amount, a non-numeric
            ' amount, the unknown code 7, code 403 without its TransactionData and code 4 without
            ' CashBack. All of them answer code 3 Invalid request.
            For Each arrRequest As String() In {New String() {"0", "0", ""}, New String() {"12a", "0", ""}, New String() {"100", "7", ""}, New String() {"100", "403", ""}, New String() {"100", "4", ""}}
                Assert.Contains("<Status Code=""3"" Text=""Invalid request"" />", oHost.Run(StartRequest("1", arrRequest(0), arrRequest(1), arrRequest(2))))
            Next
            ' An unclosed xLiteRq cannot be parsed and fails at the MTMS level. None of these
            ' requests reaches the terminal, which would log command 222 for a payment.
            Assert.Contains("-> Status_FAILED", oHost.Run("20900 1 <xLiteRq Cmd=""Start"">"))
            Assert.DoesNotContain("Terminal command 222", oHost.Log)
        End Using
    End Sub

    <Fact>
    Public Sub StopRequestGivesTheTimeoutAndOtherMessagesAreUnsupported()
        Using oHost As New Host
            ' A Stop request answers directly with Timeout 10 and OK, while any other Cmd, such as
            ' Status, answers code 4 Unsupported message.
            Dim sAnswer As String = oHost.Run("20900 1 <xLiteRq Cmd=""Stop"" />")
            Assert.Contains("<xLiteRs Cmd=""Stop""><EftData Timeout=""10"" /><Status Code=""0"" Text=""OK"" /></xLiteRs>", sAnswer)
            Assert.Contains("<Status Code=""4"" Text=""Unsupported message"" />", oHost.Run("20900 1 <xLiteRq Cmd=""Status"" />"))
        End Using
    End Sub

    <Fact>
    Public Sub DeclinedPaymentShowsTheTerminalStatusText()
        ' The terminal declines any amount over DeclineAbove: 5000 > 1000, so it answers result 5
        ' with Amount over limit and 1000 formatted as 1000 \ 100 = 10, then 1000 Mod 100 = 0 as
        ' 00, giving 10,00.
        Using oHost As New Host(sGui:="DisplayTimer=0.1", sTerminal:="DeclineAbove=1000")
            Dim sAnswer As String = oHost.Run(StartRequest("9", "5000", "0"))
            ' The ECR answers code 29 with the terminal's text, shows that text on the GUI as a
            ' display command of type D, and counts TransactionFailed.
            Assert.Contains("<Status Code=""29"" Text=""Amount over limit 10,00"" />", sAnswer)
            Assert.Contains("DECLINED", sAnswer)
            Assert.Contains("CmdType=""D"" Timeout="""" DisplayText=""Amount over limit 10,00""", oHost.Log)
            Assert.Contains("TransactionFailed=1", oHost.Run("stats 20900"))
        End Using
    End Sub

    <Fact>
    Public Sub DuplicateRequestIsAskedOrRefused()
        Using oHost As New Host(sGui:="DisplayTimer=0.1")
            Assert.Contains("Code=""0""", oHost.Run(StartRequest("55", "700", "0")))

            ' A second request with the same receipt 55, amount 700 and code 0 asks the clerk:
            ' btnIPOS2 refuses with code 17, and btnIPOS1 goes on with the payment.
            Dim oAnswer = oHost.RunAsync(StartRequest("55", "700", "0"))
            AnswerTo("Same receipt, amount and type again. Continue?", "btnIPOS2")
            Assert.Contains("<Status Code=""17"" Text=""Duplicate transaction refused"" />", oAnswer.Result)

            oAnswer = oHost.RunAsync(StartRequest("55", "700", "0"))
            AnswerTo("Same receipt, amount and type again. Continue?", "btnIPOS1")
            Assert.Contains("<Status Code=""0"" Text=""OK"" />", oAnswer.Result)

            ' A retry skips the check; without AskDoubleCheckConfirm the repeat is refused at once.
            Assert.Contains("<Status Code=""0"" Text=""OK"" />", oHost.Run(StartRequest("55", "700", "0", "RetryFlag=""1""")))
            oHost.Run("set 20900 AskDoubleCheckConfirm False")
            Assert.Contains("<Status Code=""17""", oHost.Run(StartRequest("55", "700", "0")))
            Assert.Contains("CmdType=""D"" Timeout="""" DisplayText=""Duplicate transaction refused""", oHost.Log)
            ' Only a full match is refused: amount 701 passes, and receipt 56 as a refund passes
            ' once before its repeat is refused.
            Assert.Contains("<Status Code=""0""", oHost.Run(StartRequest("55", "701", "0")))
            Assert.Contains("<Status Code=""0""", oHost.Run(StartRequest("56", "700", "1")))
            Assert.Contains("<Status Code=""17""", oHost.Run(StartRequest("56", "700", "1")))
        End Using
    End Sub

    <Fact>
    Public Sub SignatureAndIdentityAreAskedAfterThePayment()
        ' CVM S is neither A nor /, so the terminal reports a signature. With IdentityCheck 1 both
        ' checks are displayed, joined by a line break that the escaped log shows as &#13;&#10;.
        Using oHost As New Host(sGui:="DisplayTimer=0.1", sTerminal:="CVM=S;IdentityCheck=1")
            Dim sAnswer As String = oHost.Run(StartRequest("1", "100", "0"))
            Assert.Contains("EnableSignature=""Yes""", sAnswer)
            Assert.Contains("DisplayText=""Check the customer&apos;s signature&#13;&#10;Check the customer&apos;s identity""", oHost.Log)

            ' set 20902 changes the terminal's settings between payments: IdentityCheck 0 leaves
            ' only the signature check, and CVM / gives NO CVM with both checks turned off in the
            ' answer.
            oHost.Run("set 20902 IdentityCheck 0")
            oHost.Run(StartRequest("2", "100", "0"))
            Assert.Contains("DisplayText=""Check the customer&apos;s signature""", oHost.Log)

            oHost.Run("set 20902 CVM /")
            sAnswer = oHost.Run(StartRequest("3", "100", "0"))
            Assert.Contains("CVM=""NO CVM"" EnableCheckPerson=""No"" EnableSignature=""No""", sAnswer)
        End Using
    End Sub

    <Fact>
    Public Sub LoyaltyAndCashWaitsForTheCardAndCanBeCancelled()
        Using oHost As New Host(sEcr:="BonusQuestion=True")
            ' With BonusQuestion on, the clerk is asked how to use the card, and btnIPOS2 leads to
            ' a wait for a loyalty card. The card message with 7 and BONUSCARD fills it, so the
            ' answer reports card BAN7 with usage method 10 once the terminal has run type 10.
            Dim oAnswer = oHost.RunAsync(StartRequest("1", "900", "0"))
            AnswerTo("Choose how to use the card", "btnIPOS2")
            Host.WaitFor(Function() oHost.Log.Contains("DisplayText=""Read the loyalty card"""))
            Assert.Contains("-> OK", oHost.Run(BonusCard("20900", "7", "BONUSCARD")))
            Dim sAnswer As String = oAnswer.Result
            Assert.Contains("VelveroFileID=""7"" UsageMethod=""10"" UsageIsPayment=""0""", sAnswer)
            Assert.Contains("CardNumber=""BAN7"" CardName=""BONUSCARD""", sAnswer)
            Assert.Contains("Terminal transaction type 10 amount 900", oHost.Log)

            oAnswer = oHost.RunAsync(StartRequest("2", "900", "0"))
            AnswerTo("Choose how to use the card", "btnIPOS2")
            ' The log still holds the first wait's display line, so the second wait is seen when
            ' the count reaches 2; command 5006 then interrupts it with code 18.
            Host.WaitFor(Function() Text.RegularExpressions.Regex.Matches(oHost.Log, "DisplayText=""Read the loyalty card""").Count = 2)
            Assert.Contains("-> OK", oHost.Run("20900 5006"))
            Assert.Contains("<Status Code=""18"" Text=""Interrupted"" />", oAnswer.Result)
        End Using
    End Sub

    <Fact>
    Public Sub LoyaltyRegistrationAfterPaymentLetsTheClerkChooseTheCard()
        ' A card name containing & checks that the answer escapes it only once, never as
        ' &amp;amp;.
        Using oHost As New Host(sEcr:="BonusQuestion=True", sTerminal:="CardName=VISA&CO")
            Dim oAnswer = oHost.RunAsync(StartRequest("1", "900", "0"))
            AnswerTo("Choose how to use the card", "btnIPOS1")
            ' Two cards are read while the question is open.
            Assert.Contains("-> OK", oHost.Run(BonusCard("20900", "7", "CARDSEVEN")))
            Assert.Contains("-> OK", oHost.Run(BonusCard("20900", "8", "CARDEIGHT")))
            AnswerTo("Register the loyalty card?", "btnIPOS1")
            ' The first registration is declined and the clerk tries again.
            oHost.Run("set 20902 DeclineAbove 100")
            ' 900 is over the new limit of 100, so the terminal declines the type 11 registration
            ' and the ECR asks whether to retry. The limit goes back to 100000 before the retry is
            ' accepted.
            AnswerTo("Choose the loyalty card", "btnIPOS2")
            Host.WaitFor(Function() Host.Text("lblDisplay") = "Loyalty registration failed. Try again?")
            oHost.Run("set 20902 DeclineAbove 100000")
            AnswerTo("Loyalty registration failed. Try again?", "btnIPOS1")
            Dim sAnswer As String = oAnswer.Result
            Assert.DoesNotContain("&amp;amp;", sAnswer)
            ' The earlier card BAN7 is logged as removed and CARDEIGHT as accepted, and the
            ' customer receipt has the purchase receipt followed by the loyalty one.
            Assert.Contains("REMOVED LOYALTYCARD: BAN7", oHost.Log)
            Assert.Contains("ACCEPTED LOYALTYCARD: CARDEIGHT", oHost.Log)
            Assert.Contains("Terminal transaction type 11 amount 900", oHost.Log)
            Assert.Matches("CustomerReceipt=""[^""]*PURCHASE[^""]*LOYALTY", sAnswer)
        End Using
    End Sub

    <Fact>
    Public Sub SecondRequestWhileTheTerminalIsHeldIsBusy()
        ' WaitMutexTimeout 300, down from the default 3000, keeps the second request's wait short
        ' while the first request holds the terminal.
        Using oHost As New Host(sEcr:="BonusQuestion=True;WaitMutexTimeout=300")
            Dim oFirst = oHost.RunAsync(StartRequest("1", "900", "0"))
            AnswerTo("Choose how to use the card", "btnIPOS3")
            ' btnIPOS3 leads to a further question; once its btnIPOS1 is enabled, the first
            ' request is known to hold the terminal.
            Host.WaitFor(Function() Host.Enabled("btnIPOS1"))
            Dim sQuestion As String = Host.Text("lblDisplay")
            ' The second request answers code 2 busy with RetryStatus 1, and end of day (101)
            ' fails as well. Clicking btnIPOS1 then lets the first payment finish with its 900.
            Dim sBusy As String = oHost.Run(StartRequest("2", "900", "0"))
            Assert.Contains("RetryStatus=""1""", sBusy)
            Assert.Contains("<Status Code=""2"" Text=""Terminal is busy"" />", sBusy)
            ' The busy answer leaves the holder's tags and window alone.
            Assert.DoesNotContain("CustomerReceipt", sBusy)
            Assert.Equal(sQuestion, Host.Text("lblDisplay"))
            Assert.Contains("-> Status_FAILED", oHost.Run("20900 101"))
            Host.Click("btnIPOS1")
            Assert.Contains("<Status Code=""0"" Text=""OK"" />", oFirst.Result)
            Assert.Contains("Amount=""900""", oFirst.Result)
        End Using
    End Sub

    <Fact>
    Public Sub ReceiptExtensionsOpenReopenAndCloseTheReceipt()
        Using oHost As New Host(sEcr:="UseExtensions=True")
            ' With UseExtensions, the payment is wrapped by terminal commands 251 (open) and 252
            ' (close), and receipt 1 is passed in tag 9F9931 as the 4 bytes 00000001.
            Assert.Contains("<Status Code=""0""", oHost.Run(StartRequest("1", "100", "0")))
            Assert.Contains("Receipt Opened 1", oHost.Log)
            Assert.Contains("Receipt Closed", oHost.Log)
            Assert.Contains("9F9931 [4] 00000001", oHost.Log)

            ' A receipt left open on the terminal is closed and opened again.
            Dim oOpen As New Velvero.MTMSTools.ManCommand With {.ApplicationType = 450, .Command = 251}
            Assert.Contains("-> OK", oHost.Run("20902 10 hex:" & Velvero.MTMSTools.GeneralConvert.Bytes2Hex(oOpen.PacketGet)))
            Assert.Contains("<Status Code=""0""", oHost.Run(StartRequest("2", "100", "0")))
            Assert.Contains("Receipt open status: 6", oHost.Log)
            Assert.Contains("Receipt Opened 2", oHost.Log)
        End Using
    End Sub

    <Fact>
    Public Sub LongReceiptLineIsWrappedAtTheReceiptWidth()
        ' The name has 70 characters, so at the receipt width of 32 it splits into 32 + 32 + 6,
        ' joined by CRLF.
        Dim sName As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789abcdefghijklmnopqrstuvwxyz01234567"
        Using oHost As New Host(sEcr:="CustomerReceipt=0", sTerminal:="CardName=" & sName)
            Dim sAnswer As String = oHost.Run(StartRequest("1", "100", "0"))
            Assert.Contains(sName.Substring(0, 32) & vbCrLf & sName.Substring(32, 32) & vbCrLf & sName.Substring(64), sAnswer)
            ' AT&T checks escaping in the receipt attribute: the & appears once, as &amp;.
            oHost.Run("set 20902 CardName AT&T")
            Assert.Matches("CustomerReceipt=""[^""]*AT&amp;T", oHost.Run(StartRequest("2", "100", "0")))
        End Using
    End Sub

End Class
