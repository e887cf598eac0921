' Connects a POS to a payment terminal inside the MTMS host. The host calls Command, and command 1
' carries an XML request from the POS. The class turns that request into tag-encoded terminal
' commands and sends them through the CommandRedirect event. It then builds an XML answer holding
' amounts, card data and receipts. Dialogs and display texts go to a separate GUI application
' through the same event, and only one transaction or terminal maintenance command runs at a time
' under oMux. Per-transaction state lives in fields and in the oSentTags and oReceivedTags
' containers, which ClearTransactionData resets, while commands arriving during a transaction
' change shared flags to register loyalty cards or cancel.
Imports Velvero.MTMSInterface
Imports Velvero.MTMSTools
Imports Velvero.MTMSClientTools
Imports System.Xml

''' <summary>
''' Implements the host interfaces itself: Settings returns Me, so ISettings calls land in the List,
''' Read, Write and ReadXML functions below, and Stats exposes the oStats counters.
''' </summary>
Public Class ECRInterface
	Implements IApplication
	Implements IStatProvider
	Implements ISettingsProvider
	Implements ISettings
	Implements ISchedulerClient

#Region " Private"

	'  Change values in every application
	Public Event ScheduleJob As ISchedulerClient.ScheduleJobEventHandler Implements ISchedulerClient.ScheduleJob
	''' <summary>
	''' Of the events declared here, this class raises only CommandRedirect and ScheduleJob;
	''' CommandConnection and CommandConnectionNoResponse exist to satisfy IApplication.
	''' </summary>
	Public Event CommandConnection As IApplication.CommandConnectionEventHandler Implements IApplication.CommandConnection
	''' <summary>
	''' Every outgoing call uses this event: the target application id comes first, the sender id
	''' second, and the handler fills the last ByRef argument with the response. Callers read its
	''' Status right after, so a handler that leaves it Nothing makes the caller throw into its
	''' Catch.
	''' </summary>
	Public Event CommandRedirect As IApplication.CommandRedirectEventHandler Implements IApplication.CommandRedirect
	Public Event CommandConnectionNoResponse As IApplication.CommandConnectionNoResponseEventHandler Implements IApplication.CommandConnectionNoResponse

	''' <summary>
	''' The ApplicationID setter compares against this default to choose the log short name.
	''' GetParamsFromTMS sends it as the sender id whatever ApplicationID is set to.
	''' </summary>
	Const iDefaultApplicationID As Int32 = 20900
	Const sDefaultShortName As String = "AppECR"
	Private sLongName As String = "Application ECR Interface v" & Mid(System.Reflection.Assembly.GetExecutingAssembly.FullName, InStr(System.Reflection.Assembly.GetExecutingAssembly.FullName, "Version=") + 8, 3)

	''' <summary>
	''' The numeric values are matched against the Id attributes of the language XML by
	''' GetTextByEnum. ReturnFromError and the unsupported-message branches also send some of them
	''' to the POS as response status codes. The values from 102 upward label receipt and end-of-day
	''' lines.
	''' </summary>
	Private Enum eMessages
		Unknown = 0
		MutexNotReleased = 2
		XMLFailed = 3
		UnsupportedMessage = 4
		WaitEventTimeOut = 5
		SendReceiveFailed = 7
		PosOpenFailed = 8
		PosCloseFailed = 9
		ReceitpOpenFailed = 10
		ReceiptCloseFailed = 11
		InstallWelcome = 12
		Yes = 13
		No = 14
		Purchace = 15
		Refund = 16
		DoubleCheck = 17
		Interrupted = 18
		TerminalStatusFailed = 19
		DoubleCheckText = 20
		FailedToShowGui = 21
		ReadLoyaltyCard = 22
		ChooseCardUseMethod = 23
		LoyaltyAndCard = 24
		LoyaltyAndCash = 25
		LoyaltyConfirm = 26
		MultipleLoyalties = 27
		CommandFailed = 28
		NotApproved = 29
		MTMSRestart = 30

		'Receipt tekstit
		Amount = 102
		CardNumber = 103
		LiteMsgPin = 104
		LiteMsgSign = 105
		TermInfo = 106
		AID = 107
		SignApprovalMsg = 108
		PinUsed = 109
		SignUsed = 110
		Reference = 111
		Auth = 112
		IdentityCheck = 113
		Session = 114
		Payments = 115
		PaymentReversals = 116
		Refunds = 117
		RefundCancellations = 118
		TotalTransactions = 119
		AmountPayments = 120
		AmountPaymentReversals = 121
		AmountRefunds = 122
		AmountRefundCancellations = 123
		TotalAmountTransactions = 124
		EndOfDayStatus = 125
		IdentityCheckMsg = 127
		SignatureCheckMsg = 128
		LoyaltyRegFailedMsg = 129
		SelectTerminalApp = 130
		LiteMsgNoCVM = 131

	End Enum

	''' <summary>
	''' Tag numbers, turned into tag bytes by eTag2Tag and into hex lookup keys by eTag2Str. Values
	''' up to two bytes and the three-byte 9F99xx values are written to oSentTags and read back from
	''' oReceivedTags.
	''' </summary>
	Private Enum eTag
		AID = &H4F
		AmountAuthorized = &H81
		AuthResponseCode = &H8A
		AuthCode = &H89
		TVR = &H95
		TSI = &H9B
		AmountOther = &H9F04

		TransactionType = &H9F9901
		TipAmount = &H9F9902
		CashierID = &H9F9903
		ArchiveID = &H9F9904
		ReceiptDataInResponse = &H9F9906
		TransactionStatus = &H9F9907
		CancellationId = &H9F990A
		IssuerId = &H9F990B
		SessionNumber = &H9F990C
		Pan = &H9F990E
		PaymentApplicationName = &H9F990F
		TerminaID = &H9F990D
		OnlineIndicator = &H9F9913
		CardReadingMethod = &H9F9915

		EndOfDayData = &H9F9918
		IdMethod = &H9F991F
		TransactionNumber = &H9F992D
		CardAcceptorCode = &H9F992C
		StatusText = &H9F992F
		ReceiptReference = &H9F9931
		CancelReceiptReference = &H9F9938

		ReceiptPrinting = &H9F9905
		IdentityCheck = &H9F9927
		UsageMethod = &H9F9929
		TransactionData = &H9F9950
		TransactionDataStorageOption = &H9F9949
		CardValid = &H9F9919
		FinancialStatus = &H9F993B
		RetryFlag = &H9F994D

	End Enum

	''' <summary>
	''' Operator and host settings. For any name that this class does not handle itself, ISettings
	''' Read, Write and List fall through to this object's SettingBase methods.
	''' </summary>
	Private Class SettingPrivate : Inherits MTMSTools.SettingBase
		' ****************************************************************************************************
		' *	Change values in every application
		' ****************************************************************************************************

		'MTMS setting
		Protected Friend MTMSID As Int32
		''' <summary>
		''' Write sets it together with Log.DebugMode. Name then appends "(DebugMode)", and the
		''' terminal maintenance commands log their sent tags only while it is set.
		''' </summary>
		Protected Friend DebugMode As Boolean
		Protected Friend ApplicationID As Int32 = iDefaultApplicationID
		''' <summary>
		''' Minutes until the next parameter request after a job-1 run. ExecuteJob copies it into
		''' iJobAddMinutes, replacing the 1-minute delay used the first time.
		''' </summary>
		Protected Friend NoParamsRetry As Int32 = 62

		'Operator settings
		'	Timeout
		Protected Friend WaitMutexTimeout As Int32 = 3000
		''' <summary>
		''' Returned to the POS in seconds for stop requests; the default 10000 ms is reported as
		''' Timeout 10.
		''' </summary>
		Protected Friend WaitResultTimeout As Int32 = 10000

		''' <summary>
		''' Application id of the terminal connection. SendReceiveCommand refuses to send while it
		''' is 0, and FirstUseInstallation sets it from Install.dat or from the installer choice.
		''' </summary>
		Protected Friend TerminalAppId As Int32
		''' <summary>
		''' Application id of the GUI that shows every dialog. It is set by the "gui" or "inst_gui"
		''' setting from the IApplication passed as the value.
		''' </summary>
		Protected Friend GuiAppId As Int32
		Protected Friend ACUFrame As Boolean = False
		Protected Friend CustomerReceiptWidth As Integer = 32
		Protected Friend ControlReceiptWidth As Integer = 40
		''' <summary>
		''' Folder for Install.dat and the language file; CheckFiles creates it on first start.
		''' </summary>
		Protected Friend ApplicationFolder As String = AppDomain.CurrentDomain.BaseDirectory & "ApplicationData_20900\"
		Protected Friend LanguageXML As String = "Language.xml"
		''' <summary>
		''' MakeCommand copies this into ApplicationType of each outgoing ManCommand.
		''' </summary>
		Protected Friend PaymentAppId As Integer = 450
		''' <summary>
		''' Command number used for the payment, loyalty, end-of-day, offline and bank parameter
		''' packets alike.
		''' </summary>
		Protected Friend PaymentCmd As Integer = 222
		Protected Friend CashierNro As Integer = 1

		'end of day parameters
		Protected Friend EndOfDayTime As String = ""
		''' <summary>
		''' DoubleChecker turns on the duplicate check in Command1_ProcessMessage. When
		''' AskDoubleCheckConfirm is also set, the user may confirm a repeat; otherwise a repeat is
		''' shown and then rejected.
		''' </summary>
		Protected Friend DoubleChecker As Boolean = True
		Protected Friend AskDoubleCheckConfirm As Boolean = True
		''' <summary>
		''' Chooses between two tag sets in ReadSentTags. Without it the set is ArchiveID,
		''' CancellationId and CashierID; with it the set is ReceiptReference,
		''' CancelReceiptReference and ReceiptPrinting. It also enables the receipt open/close,
		''' cancel and magstripe terminal commands, which otherwise report success without
		''' contacting the terminal.
		''' </summary>
		Protected Friend UseExtensions As Boolean = False
		''' <summary>
		''' Packet type placed in every outgoing ManCommand by MakeCommand.
		''' </summary>
		Protected Friend PacketType As Int32 = &H8

		''' <summary>
		''' Value sent in the ReceiptPrinting tag, which is written only with UseExtensions.
		''' </summary>
		Protected Friend ReceiptPrinting As Byte = &H0

		'Setup params
		Protected Friend FirstUseInstall As Boolean = True
		''' <summary>
		''' While False, command 1 runs FirstUseInstallation instead of a transaction. While
		''' FirstUseInstall above is True, RequestJobs schedules no parameter requests and
		''' ServerStart skips the update registration.
		''' </summary>
		Protected Friend InstallationDone As Boolean = True

		'Timeouts
		Protected Friend PollDelay As Integer = 50

		''' <summary>
		''' Tag numbers holding the terminal's customer and control receipt texts. The value 0 makes
		''' ReadReceivedTags build that receipt itself with CreateReceipt. eTag2Str converts these
		''' numbers the same way as eTag values.
		''' </summary>
		Protected Friend CustomerReceipt As Int32 = &H9F993A
		Protected Friend ControlReceipt As Int32 = &H9F9939

		''' <summary>
		''' When set, the GUI shows signature and/or identity check prompts after the payment,
		''' driven by the flags that ReadReceivedTags returns.
		''' </summary>
		Protected Friend CheckSignAndIdMsg As Boolean = True
		''' <summary>
		''' Asks before the payment whether the customer pays by card or collects a cash bonus with
		''' a loyalty card.
		''' </summary>
		Protected Friend BonusQuestion As Boolean = False
		''' <summary>
		''' Milliseconds slept after a successful receipt open, before the payment is sent.
		''' </summary>
		Protected Friend CommandDelay As Integer = 0
		Protected Friend ReceiptConvertToDos As Boolean = False
		''' <summary>
		''' Millisecond budget for waiting for a loyalty card, and the timeout passed to the loyalty
		''' confirmation dialog.
		''' </summary>
		Protected Friend WaitDialogTimeout As Integer = 60000
		''' <summary>
		''' When True, the loyalty registration goes ahead even if the confirmation dialog is
		''' declined or times out; the dialog is still shown.
		''' </summary>
		Protected Friend AskLoyaltyConfirm As Boolean = False

		''' <summary>
		''' Chooses the ReceiptDataInResponse value: 3 instead of 5 for payments, and 0 instead of 4
		''' for cash loyalty. When False, printer control bytes are also stripped from receipts.
		''' </summary>
		Protected Friend CompactReceipt As Boolean = True
		Protected Friend AddCarriageReturn As Boolean = True
		Protected Friend TransactionData As Boolean = True

		''' <summary>
		''' Passed to EFT2Str for every receipt and status text read from the terminal.
		''' </summary>
		Protected Friend ForcedConversion As Integer = 0

		'Language
		Protected Friend Language As String = "en"

		'XML
		Protected Friend w3cXML As Boolean = True

		'broadcast target group
		Protected Friend BroadCast As String = "ecr"
		''' <summary>
		''' When set, ReturnFromError reports most errors to the POS as CommandFailed (28) while
		''' keeping the text of the original message.
		''' </summary>
		Protected Friend UseSpecifiedReturnCodeToPos As Boolean = False
	End Class

	'settings
	'	fields
	Private ReadOnly Log As New MTMSTools.LogWriter("AppECR.Application", sDefaultShortName)
	''' <summary>
	''' Texts of the selected language from LoadMessages, and Nothing until a language file loads.
	''' While it is Nothing, CheckParamsNeeded makes RequestJobs ask TMS for parameters.
	''' </summary>
	Private arrMessages As MTMSTools.SafeCollection

	''' <summary>
	''' Polling lock shared by the transaction command and the end-of-day, offline and bank
	''' parameter commands, so that only one of them talks to the terminal at a time. It is not
	''' re-entrant: a second WaitOne on the owning thread finds it Reserved and polls until its
	''' timeout.
	''' </summary>
	Private Class Mux

		Private Enum eMuxState As Integer
			Unknown = 0
			Released = 1
			Reserved = 2
		End Enum

		''' <summary>
		''' Thread that took the lock; ReleaseMutex compares the caller against it.
		''' </summary>
		Private oOwner As Object
		''' <summary>
		''' Lock state held as an Integer so that Interlocked.CompareExchange can swap it.
		''' </summary>
		Private iReleased As Integer = eMuxState.Released
		Private iPollDelay As Integer = 50
		''' <summary>
		''' Set from the polldelay setting; it is the sleep between attempts in WaitOne, 50 ms by
		''' default.
		''' </summary>
		Public WriteOnly Property PollDelay() As Integer
			Set(ByVal Value As Integer)
				iPollDelay = Value
			End Set
		End Property

		''' <summary>
		''' Returns True once this call moves the state from Released to Reserved. It returns False
		''' after iTimeout milliseconds or on any exception. With the default 3000 ms timeout and 50
		''' ms poll, about 60 attempts are made.
		''' </summary>
		Public Function WaitOne(ByVal iTimeout As Integer) As Boolean
			' Tarkistetaan onko oMux vapaa

			Dim iStartTime As Long
			Try
				' Ticks are 100 ns units, so dividing by 10000 gives milliseconds for the timeout
				' comparison.
				iStartTime = Now.Ticks \ 10000
				While Now.Ticks \ 10000 - iStartTime < iTimeout
					' The compare and the set happen as one atomic step, so of two competing
					' threads only one sees Released returned.
					If System.Threading.Interlocked.CompareExchange(iReleased, eMuxState.Reserved, eMuxState.Released) = eMuxState.Released Then
						' The comparand is the current value, so the owner is replaced with the
						' calling thread whatever it held before.
						System.Threading.Interlocked.CompareExchange(oOwner, System.Threading.Thread.CurrentThread, oOwner)
						Return True
					End If

					System.Threading.Thread.Sleep(iPollDelay)
				End While
				Return False
			Catch
				Return False
			End Try
		End Function
		Public Function ReleaseMutex() As Boolean
			' Vapautetaan mutex

			'  Tutkitaan että pyynnön tekijä on sama kuin mutexin omistaja
			Try
				' Clears the owner only when it is the calling thread; a call from any other
				' thread leaves the lock reserved and returns False.
				If System.Threading.Interlocked.CompareExchange(oOwner, Nothing, System.Threading.Thread.CurrentThread) Is System.Threading.Thread.CurrentThread Then
					' Sets the state back to Released; the comparand is the value just read, so
					' the write happens unless the state changed in between.
					System.Threading.Interlocked.CompareExchange(iReleased, eMuxState.Released, iReleased)
					Return True
				Else
					Return False
				End If

			Catch
				Return False
			End Try
		End Function
	End Class

	''' <summary>
	''' oSentTags collects the request tags for the current terminal command, and oReceivedTags
	''' holds the last terminal reply. ClearTransactionData empties both, and ReturnFromError also
	''' writes a status text into oReceivedTags so that receipts can show it.
	''' </summary>
	Private ReadOnly oMux As New Mux
	Private ReadOnly oSentTags As New MTMSTools.BER_TLV
	Private ReadOnly oReceivedTags As New MTMSTools.BER_TLV
	''' <summary>
	''' Application ids taken from settings whose names start with INST_. FirstUseInstallation
	''' offers them as terminal choices in this order.
	''' </summary>
	Private arrInstallApps As MTMSTools.SafeCollection
	Private arrInstallAppsName As MTMSTools.SafeCollection

	Private ReadOnly Setting As New SettingPrivate
	Private ReadOnly oStats As New StatsPrivate() 'Tilastoluokka

	''' <summary>
	''' True while a job-1 parameter request is scheduled and has not yet run, so RequestJobs does
	''' not schedule a second one.
	''' </summary>
	Private bParamsScheduled As Boolean
	''' <summary>
	''' Delay for the next parameter request: 1 minute the first time, then NoParamsRetry after each
	''' run.
	''' </summary>
	Private iJobAddMinutes As Int32 = 1
	''' <summary>
	''' Time the last end of day was scheduled. Starting at yesterday lets the first passed
	''' end-of-day time of today trigger.
	''' </summary>
	Private oLastCloseBatch As DateTime = Now.AddDays(-1)
	''' <summary>
	''' Next end-of-day time. The endofdaytime setting sets it, and it moves forward one day each
	''' time job 2 is scheduled.
	''' </summary>
	Private oCmpDate As DateTime

	Private bInstallationOK As Boolean
	''' <summary>
	''' Set by ServerStart and cleared by ServerStop; Command and RequestJobs refuse to work while
	''' it is False.
	''' </summary>
	Private bApplicationRunning As Boolean = False
	''' <summary>
	''' Set when command 261 stores a loyalty card. It ends the cash-bonus wait loop, enables the
	''' loyalty steps after the payment, and holds back the payment receipts in ReadReceivedTags. It
	''' is cleared per transaction.
	''' </summary>
	Private bBonusReceived As Boolean

	''' <summary>
	''' True during the cash-bonus wait; commands 5006 and 5009 clear it to end that wait as a
	''' cancel.
	''' </summary>
	Private bCashBonusStarted As Boolean
	''' <summary>
	''' Set when the payment was not approved or command 5006 cancelled; it blocks the loyalty
	''' registration after the payment.
	''' </summary>
	Private bCancelTransaction As Boolean

	''' <summary>
	''' Set by ReadReceivedTags for FinancialStatus 01 or 81; it allows loyalty registration for a
	''' refund.
	''' </summary>
	Private bLoyaltyRefund As Boolean

	''' <summary>
	''' Array copy of arrInstallApps used to map the installer's 1-based choice to an application
	''' id.
	''' </summary>
	Private InstalledApps As Int32()
	''' <summary>
	''' Numbers the lines of sInstalledAppsName from 1, matching the choice labels in the installer
	''' dialog.
	''' </summary>
	Private iSettingCounter As Integer = 1
	Private sInstalledAppsName As String

	''' <summary>
	''' Tracks an open terminal receipt when UseExtensions is set. ReceiptOpen closes an open
	''' receipt first, and ReceiptClose clears the flag on success.
	''' </summary>
	Private bReceiptOpen As Boolean

	''' <summary>
	''' Loyalty cards of the current transaction. Row 0 holds the issuer id, row 1 the BAN value and
	''' row 2 the usage name; columns 0 to 3 hold up to four cards in arrival order.
	''' </summary>
	Private LoyaltyCards As String(,) = New String(2, 3) {}
	''' <summary>
	''' The number of cards stored; InsertLoyaltyCards keeps it at most 4.
	''' </summary>
	Private LoyaltyCardCounter As Int32
	''' <summary>
	''' The last approved receipt id, amount and POS transaction code, kept for the duplicate
	''' check. iLastType -1 matches no accepted code before the first approval.
	''' </summary>
	Private iLastReceipt As Int32
	Private iLastAmount As Int32
	Private iLastType As Int32 = -1
	''' <summary>
	''' Payment receipt texts as read from the terminal, before HandleReceipt formatting. The
	''' loyalty steps append their receipts to these and format the combined text once.
	''' </summary>
	Private sCurrentCustomerReceipt As String
	Private sCurrentControlReceipt As String
	''' <summary>
	''' POS transaction code string from the last start request. ReadReceivedTags reads this field
	''' directly, since it declares no local of that name.
	''' </summary>
	Private sTransactionType As String
	''' <summary>
	''' Label used in the SENT TAGS and RECEIVED TAGS log lines.
	''' </summary>
	Private sTransactionTypeName As String
	''' <summary>
	''' Echoed back into xLiteRs/PosSeqNumber of the start response.
	''' </summary>
	Private sPosSequenceNumber As String
	''' <summary>
	''' Set from RetryFlag "1" of the POS; while it is True, Command1_ProcessMessage skips the
	''' duplicate check.
	''' </summary>
	Private bRetry As Boolean = False

#End Region

#Region " Settings"
	''' <summary>
	''' Counters reported through IStatProvider.Stats; each one is incremented where the matching
	''' outcome happens.
	''' </summary>
	Private Class StatsPrivate : Inherits MTMSTools.StatBagBase
		'commands
		Protected Friend Command As Long
		Protected Friend UnknownCommand As Long
		Protected Friend LoadMessagesFailed As Long
		Protected Friend GetParamsFailed As Long
		Protected Friend EndOfDayOK As Long
		Protected Friend EndOfDayFailed As Long
		Protected Friend TransactionOK As Long
		Protected Friend TransactionFailed As Long
		Protected Friend ReturnFromError As Long
		Protected Friend ReturnFromErrorLoyalty As Long
		Protected Friend LoyaltyOK As Long
		Protected Friend LoyaltyCash As Long
		Protected Friend SendReceiveCommand As Long
		Protected Friend SendReceiveCommandFailed As Long
	End Class

	Private Function List() As String() Implements ISettings.List
		Return Setting.List()
	End Function

	''' <summary>
	''' Handles four computed names case-insensitively and passes any other name to SettingPrivate.
	''' "stats" returns the text from Stats2String, which holds flags and log statistics rather than
	''' the oStats counters.
	''' </summary>
	Private Function Read(ByVal sSetting As String) As Object Implements ISettings.Read
		Try
			Select Case LCase(sSetting)
				Case "shortname"
					Return Log.ShortName
				Case "running"
					Return bApplicationRunning
				Case "applicationid"
					Return ApplicationID
				Case "stats"
					Return Stats2String()
				Case Else
					Return Setting.Read(sSetting)
			End Select
		Catch
			Log.AppError("SettingRead")
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' Handles a setting in two steps. First, a name starting with "INST_" adds the value's
	''' application to the installer list; Mid is compared as written, so only the upper-case prefix
	''' counts. Then the lower-cased name selects a special case or falls through to SettingPrivate,
	''' whose result is returned. Any exception returns False.
	''' </summary>
	Private Function Write(ByVal sSetting As String, ByRef oValue As Object) As Boolean Implements ISettings.Write
		Try
			Dim iHour As Integer
			Dim iMinute As Integer
			Dim sTime As String

			If Mid(sSetting, 1, 5) = "INST_" Then
				If arrInstallApps Is Nothing Then
					arrInstallApps = New MTMSTools.SafeCollection
				End If
				' oValue must be an IApplication here; anything else throws, and Write returns
				' False.
				arrInstallApps.Add(CType(oValue, IApplication).ApplicationID)
				' The second INST_ setting, for example, adds the line "2 = <name>", and that
				' number is what the installer dialog offers.
				sInstalledAppsName = sInstalledAppsName & iSettingCounter & " = " & CType(oValue, IApplication).Name & vbCrLf
				iSettingCounter += 1
			End If

			Select Case LCase(sSetting)
				Case "debugmode"
					Setting.DebugMode = CBool(oValue)
					Log.DebugMode = CBool(oValue)
				Case "log"
					Log.TargetLog = oValue
				Case "applicationid"
					ApplicationID = CInt(oValue)
				' A name of "INST_GUI" also reaches this case after being added to the installer
				' list.
				Case "gui", "inst_gui"
					Setting.GuiAppId = CType(oValue, IApplication).ApplicationID
				Case "endofdaytime"
					Setting.EndOfDayTime = CStr(oValue)
					sTime = Setting.EndOfDayTime
					Try
						' With "22:30", the hour comes from CutString and the minutes from what
						' remains in sTime.
						iHour = CInt(GeneralConvert.CutString(sTime, ":"))
						iMinute = CInt(sTime)
						Randomize()
						' Rnd lies in [0, 1), so 1 to 5 minutes are added. "22:30" therefore
						' becomes a time between 22:31 and 22:35 today, keeping the current
						' seconds.
						iMinute += CInt(Int(5 * Rnd() + 1))
						oCmpDate = New DateTime(Now.Year, Now.Month, Now.Day, iHour, 0, Now.Second).AddMinutes(iMinute)
					Catch
						Log.AppError("SettingWrite", "Failed to parse Setting.CloseBatchTime " & sTime)
						' A value that does not parse gives a time two minutes after the current
						' minute; at 14:07 it becomes 14:09.
						oCmpDate = New DateTime(Now.Year, Now.Month, Now.Day, Now.Hour, 0, Now.Second).AddMinutes(Now.Minute + 2)
					End Try
				Case "polldelay"
					Setting.PollDelay = CInt(oValue)
					' The lock polls with the same delay.
					oMux.PollDelay = Setting.PollDelay
				' Any other name, including INST_ names other than INST_GUI, is stored by
				' SettingPrivate.
				Case Else
					Return Setting.Write(sSetting, oValue)
			End Select

			Return True
		Catch
			Log.AppError("SettingWrite")
			Return False
		End Try
	End Function

	''' <summary>
	''' Passes the XML settings node to SettingBase.ReadXMLTo with this object as the target.
	''' </summary>
	Private Function ReadXML(ByRef oNodeSettings As System.Xml.XmlNode) As Boolean Implements ISettings.ReadXML
		Return MTMSTools.SettingBase.ReadXMLTo(oNodeSettings, Me)
	End Function

	Public ReadOnly Property Settings() As ISettings Implements ISettingsProvider.Settings
		Get
			Return Me
		End Get
	End Property

	Public ReadOnly Property Stats() As IStatBag Implements IStatProvider.Stats
		Get
			Return oStats
		End Get
	End Property

	''' <summary>
	''' Builds the text for the "stats" setting: one "Name=value" line per receipt and check flag,
	''' then the log statistics with a "Log." prefix.
	''' </summary>
	Private Function Stats2String() As String
		Try
			Return "AskDoubleCheckConfirm=" & Setting.AskDoubleCheckConfirm & vbCrLf & "DoubleChecker=" & Setting.DoubleChecker & _
			  vbCrLf & "BonusQuestion=" & Setting.BonusQuestion & _
			  vbCrLf & "ReceiptConvertToDos=" & Setting.ReceiptConvertToDos & _
			  vbCrLf & "CompactReceipt=" & Setting.CompactReceipt & _
			  vbCrLf & "AddCarriageReturn=" & Setting.AddCarriageReturn & _
			  vbCrLf & "TransactionData=" & Setting.TransactionData & _
			  vbCrLf & "w3CXML=" & Setting.w3cXML & _
			  vbCrLf & Log.Stats.StatString("Log.")
		Catch
			Log.AppError("Stats2String")
			Return ""
		End Try
	End Function
#End Region

#Region " Implements ISchedulerClient"
	''' <summary>
	''' Runs job 1 (parameter request) or job 2 (end of day) for the scheduler. An unknown id, or an
	''' exception, returns the default False.
	''' </summary>
	Public Function ExecuteJob(ByRef oJob As ISchedulerJob) As Boolean Implements ISchedulerClient.ExecuteJob
		Try
			Select Case oJob.JobID
				Case 1
					'Get parameters
					Dim bRet As Boolean = GetParamsFromTMS()
					' Clears the scheduled flag even on failure, so the next RequestJobs can
					' schedule again, now NoParamsRetry minutes ahead.
					bParamsScheduled = False
					iJobAddMinutes = Setting.NoParamsRetry
					Return bRet
				Case 2
					'End of day
					Return DoEndOfDay()
				Case Else
					Log.Write("Unknown job ID: " & oJob.JobID)
			End Select
		Catch
			Return False
		End Try
	End Function

	''' <summary>
	''' Called by the scheduler. It schedules a parameter request while no texts are loaded and,
	''' once a day, the end of day. It returns False while stopped and, through the Catch, on an
	''' exception.
	''' </summary>
	Public Function RequestJobs(ByVal oNextRequest As DateTime) As Boolean Implements ISchedulerClient.RequestJobs
		Try
			If Not bApplicationRunning Then Return False

			' Skipped during first-use setup.
			If Not Setting.FirstUseInstall AndAlso CheckParamsNeeded() Then
				Log.Write("Params not ok - scheduling parameter request from MTMS to " & Now.AddMinutes(iJobAddMinutes))
				RaiseEvent ScheduleJob(New SchedulerJob(Me, 1, Now.AddMinutes(iJobAddMinutes), Nothing))
				bParamsScheduled = True
			End If

			If Setting.EndOfDayTime <> "" Then
				' Fires when the planned time has passed on a day other than the last close.
				' Example: planned 22:33, last close yesterday; at 22:34 job 2 is scheduled for
				' now, and the plan moves to 22:33 tomorrow.
				If oCmpDate.Ticks < Now.Ticks AndAlso oCmpDate.Day <> oLastCloseBatch.Day Then
					oCmpDate = oCmpDate.AddDays(1)
					oLastCloseBatch = Now
					RaiseEvent ScheduleJob(New SchedulerJob(Me, 2, oLastCloseBatch, Nothing))
				End If
			End If

			Return True
		Catch
			Log.AppError("RequestJobs")
		End Try
	End Function

	''' <summary>
	''' True when no language texts are loaded and no request is pending.
	''' </summary>
	Private Function CheckParamsNeeded() As Boolean
		Return arrMessages Is Nothing AndAlso Not bParamsScheduled
	End Function

	''' <summary>
	''' Asks application 2 for this application's parameters with command 7 and the id as four
	''' bytes. Any reply status other than OK counts as a failure in oStats.
	''' </summary>
	Private Function GetParamsFromTMS() As Boolean
		Dim Resp As IMTMSResponse

		Try
			Dim oCmd As New MTMSCommand(7, GeneralConvert.Int2Bytes(Setting.ApplicationID))
			RaiseEvent CommandRedirect(2, iDefaultApplicationID, 0, oCmd, Resp)

			If Resp.Status = MTMSStatus.OK Then Return True

			Log.Write("Failed to get params from TMS")
			oStats.GetParamsFailed += 1
			Return False
		Catch
			oStats.GetParamsFailed += 1
			Log.AppError("GetParamsFromTMS")
			Return False
		End Try
	End Function
#End Region

#Region " Tags"
	''' <summary>
	''' One language text: the Id attribute and the Value attribute from the language file.
	''' </summary>
	Private Class Message
		Public ID As Int32
		Public Value As String
	End Class

	''' <summary>
	''' Returns the big-endian bytes of a tag number, using only as many bytes as the value needs:
	''' &amp;H4F gives {4F}, &amp;H9F04 gives {9F, 04}, and &amp;H9F9931 gives {9F, 99, 31}.
	''' </summary>
	Public Shared Function eTag2Tag(ByVal iTag As Int32) As Byte()
		' Converts the integer form of a tag to the tag bytes

		Try
			Dim iOffset As Integer
			Dim iCount As Int32 = 0

			' The thresholds set the upper bound of the array, so iCount is one less than the byte
			' count.
			If iTag > &HFFFFFF Then
				iCount = 3
			ElseIf iTag > &HFFFF Then
				iCount = 2
			ElseIf iTag > &HFF Then
				iCount = 1
			End If

			Dim arr(iCount) As Byte
			' Fills from the last byte backwards, taking the low byte of the remaining value each
			' time.
			For iOffset = arr.GetUpperBound(0) To 0 Step -1
				arr(iOffset) = iTag Mod 256
				iTag = iTag \ 256
			Next

			Return arr
		Catch
		End Try
	End Function
	Public Shared Function eTag2Str(ByVal iTag As Int32) As String
		' Converts the integer form of a tag to a hex string
		Return Velvero.MTMSTools.GeneralConvert.Bytes2Hex(eTag2Tag(iTag))
	End Function
	''' <summary>
	''' Validates a start request and writes the request tags into oSentTags; other message kinds
	''' return True and write nothing. When a field fails its check or the code is unsupported, it
	''' returns False with the tags partly written, and Command1_ProcessMessage then answers
	''' XMLFailed.
	''' </summary>
	Private Function ReadSentTags(ByVal oMsg As IXmlMessage) As Boolean
		Dim sAmountAuthorized As String
		Dim sAuthCode As String
		Dim sAmountOther As String
		Dim sReceiptId As String 'Receipt ID
		Dim sTransactionData As String 'Transaction data for lite transaction
		Dim sTransactionType As String
		Dim sRetryFlag As String

		Try

			If oMsg Is Nothing Then Return False

			'Read input data
			With oMsg
				' The POS fields are read from the PosData element and the sequence number from
				' xLiteRq.
				Select Case .Cmd
					Case XmlMessage.eCommand.Start_Request_Response
						sReceiptId = .GetAttributeValue("PosData", "ReceiptId")
						sAmountAuthorized = .GetAttributeValue("PosData", "Amount")
						sAmountOther = .GetAttributeValue("PosData", "CashBack")
						sRetryFlag = .GetAttributeValue("PosData", "RetryFlag")
						sTransactionType = .GetAttributeValue("PosData", "TransactionCode")
						sTransactionData = .GetAttributeValue("PosData", "TransactionData") 'Transaction data for lite transaction
						sAuthCode = .GetAttributeValue("PosData", "AuthCode")
						' Kept in fields for ReadReceivedTags, the logs and the response.
						Me.sTransactionType = sTransactionType
						Me.sPosSequenceNumber = .GetAttributeValue("xLiteRq", "PosSequenceNumber")
					Case Else
						Return True
				End Select
			End With

			If Not IsNumeric(sTransactionType) Then
				Log.Write("Failed to read transaction type: " & sTransactionType)
				Return False
			End If

			If Not IsNumeric(sReceiptId) Then
				Log.Write("Receipt Id not numeric: " & sReceiptId)
				Return False
			End If

			' An amount of "0" is rejected, as are empty and non-numeric values; IsNumeric alone
			' would accept "0".
			If sAmountAuthorized = "0" OrElse Not IsNumeric(sAmountAuthorized) Then
				Log.Write("Failed to read amount: " & sAmountAuthorized)
				Return False
			End If

			' Only cashback (code 4) needs a numeric CashBack amount; other codes ignore it.
			If sTransactionType = "4" AndAlso Not IsNumeric(sAmountOther) Then
				Log.Write("Failed to read CashBack amount: " & sAmountOther)
				Return False
			End If

			'Receipt Reference
			If Not Setting.UseExtensions Then
				' A long id is only logged; the request goes on without ArchiveID.
				If sReceiptId.Length > 6 Then
					Log.Write("ReceiptId too long")
				Else
					' Hex2Bytes reads the six-character text as three bytes.
					oSentTags.WriteTAG(eTag2Tag(eTag.ArchiveID), GeneralConvert.Hex2Bytes(GeneralConvert.TeeAlkuNolla(sReceiptId, 6)))
				End If
			Else
				' The receipt reference is sent only for the purchase, refund, cashback,
				' quasi-cash and game winning credit codes.
				If sTransactionType = "0" Or sTransactionType = "1" Or sTransactionType = "4" Or sTransactionType = "300" Or sTransactionType = "301" Then
					oSentTags.WriteTAG(eTag2Tag(eTag.ReceiptReference), GeneralConvert.Int2Bytes(sReceiptId))
				End If
				'Receipt Printing
				oSentTags.WriteTAG(eTag2Tag(eTag.ReceiptPrinting), GeneralConvert.Byte2Bytes(Setting.ReceiptPrinting))
			End If

			'Amount
			oSentTags.WriteTAG(eTag2Tag(eTag.AmountAuthorized), GeneralConvert.Int2Bytes(sAmountAuthorized))

			'Transaction Code description 
			Select Case sTransactionType
				' Each POS code maps to a terminal type byte, which ReadReceivedTags and
				' CreateReceipt later read back from oSentTags: 0→&H0, 1→&H5, 4→&H3, 300→&H13,
				' 301→&H14, 400→&HF, 401→&H2, 402→&H12, 403→&H10. Any other code is rejected
				' below.
				Case "0"
					sTransactionTypeName = "PURCHASE"
					oSentTags.WriteTAG(eTag2Tag(eTag.TransactionType), GeneralConvert.Byte2Bytes(&H0))

				Case "1"
					sTransactionTypeName = "REFUND"
					oSentTags.WriteTAG(eTag2Tag(eTag.TransactionType), GeneralConvert.Byte2Bytes(&H5))
					'Cancel reference
					If Not Setting.UseExtensions Then
						' Without extensions, the cancel id reuses the receipt id in the same
						' three-byte form as ArchiveID, and an id over six characters sends no
						' cancel id.
						If sReceiptId.Length <= 6 Then
							oSentTags.WriteTAG(eTag2Tag(eTag.CancellationId), GeneralConvert.Hex2Bytes(GeneralConvert.TeeAlkuNolla(sReceiptId, 6)))
						End If
					Else
						oSentTags.WriteTAG(eTag2Tag(eTag.CancelReceiptReference), GeneralConvert.Int2Bytes(sReceiptId))
					End If

				Case "4"
					sTransactionTypeName = "CASHBACK"
					oSentTags.WriteTAG(eTag2Tag(eTag.TransactionType), GeneralConvert.Byte2Bytes(&H3))
					oSentTags.WriteTAG(eTag2Tag(eTag.AmountOther), GeneralConvert.Int2Bytes(sAmountOther))

				Case "300"
					sTransactionTypeName = "QUASI-CASH"
					oSentTags.WriteTAG(eTag2Tag(eTag.TransactionType), GeneralConvert.Byte2Bytes(&H13))

				Case "301"
					sTransactionTypeName = "GAME WINNING CREDIT"
					oSentTags.WriteTAG(eTag2Tag(eTag.TransactionType), GeneralConvert.Byte2Bytes(&H14))

				' Pre-auth asks the terminal to store transaction data; codes 401 to 403 send back
				' the TransactionData hex text from the POS.
				Case "400"
					sTransactionTypeName = "PRE-AUTH"
					oSentTags.WriteTAG(eTag2Tag(eTag.TransactionType), GeneralConvert.Byte2Bytes(&HF))
					'Transaction data storage option
					oSentTags.WriteTAG(eTag2Tag(eTag.TransactionDataStorageOption), GeneralConvert.Byte2Bytes(&H1))

				Case "401"
					sTransactionTypeName = "AUTHORIZATION REVERSAL"
					oSentTags.WriteTAG(eTag2Tag(eTag.TransactionType), GeneralConvert.Byte2Bytes(&H2))
					' AuthCode is sent as text only when the POS gave one.
					If sAuthCode <> "" Then
						oSentTags.WriteTAG(eTag2Tag(eTag.AuthCode), GeneralConvert.String2Bytes(sAuthCode))
					End If
					'Transaction data storage option
					oSentTags.WriteTAG(eTag2Tag(eTag.TransactionDataStorageOption), GeneralConvert.Byte2Bytes(&H1))
					'Transaction data
					oSentTags.WriteTAG(eTag2Tag(eTag.TransactionData), GeneralConvert.Hex2Bytes(sTransactionData))

				Case "402"
					sTransactionTypeName = "TOP-UP AUTHORIZATION"
					oSentTags.WriteTAG(eTag2Tag(eTag.TransactionType), GeneralConvert.Byte2Bytes(&H12))
					'Transaction data storage option
					oSentTags.WriteTAG(eTag2Tag(eTag.TransactionDataStorageOption), GeneralConvert.Byte2Bytes(&H1))
					'Transaction data
					oSentTags.WriteTAG(eTag2Tag(eTag.TransactionData), GeneralConvert.Hex2Bytes(sTransactionData))

				Case "403"
					sTransactionTypeName = "SALE COMPLETION"
					' Sale completion refuses to go on without transaction data; 401 and 402 have
					' no such check.
					If sTransactionData = "" Then
						Log.Write("Transaction data missing. Sale completion not possible.")
						Return False
					End If
					oSentTags.WriteTAG(eTag2Tag(eTag.TransactionType), GeneralConvert.Byte2Bytes(&H10))
					'Transaction data storage option
					oSentTags.WriteTAG(eTag2Tag(eTag.TransactionDataStorageOption), GeneralConvert.Byte2Bytes(&H1))
					'Transaction data
					oSentTags.WriteTAG(eTag2Tag(eTag.TransactionData), GeneralConvert.Hex2Bytes(sTransactionData))

				Case Else
					Log.Write("Unsupported transaction type")
					Return False

			End Select

			'Compacted receipt
			If Setting.CompactReceipt = True Then
				' Receipt data format 3 with CompactReceipt, otherwise 5.
				oSentTags.WriteTAG(eTag2Tag(eTag.ReceiptDataInResponse), GeneralConvert.Byte2Bytes(&H3))
			Else
				oSentTags.WriteTAG(eTag2Tag(eTag.ReceiptDataInResponse), GeneralConvert.Byte2Bytes(&H5))
			End If

			' CashierID is sent only without extensions.
			If Not Setting.UseExtensions Then
				oSentTags.WriteTAG(eTag2Tag(eTag.CashierID), GeneralConvert.Int2Bytes(Setting.CashierNro))
			End If

			'Retry status
			If sRetryFlag = "1" Then
				' bRetry is kept for the duplicate check, and the RetryFlag tag is written in both
				' branches, as 1 or 0.
				bRetry = True
				oSentTags.WriteTAG(eTag2Tag(eTag.RetryFlag), GeneralConvert.Byte2Bytes(1))
			Else
				bRetry = False
				oSentTags.WriteTAG(eTag2Tag(eTag.RetryFlag), GeneralConvert.Byte2Bytes(0))
			End If

			Return True
		Catch
			Log.AppError("ReadSentTags")
			Return False
		End Try
	End Function

	''' <summary>
	''' Fills the EftData attributes of a start response from oReceivedTags and reports through the
	''' ByRef flags whether a signature or identity check is needed. Status 0 stores the
	''' duplicate-check values and adds the control receipt and status OK; any other status answers
	''' NotApproved with the terminal's text. IsBonus True leaves iLastType unchanged. It returns
	''' True for non-start messages too, and False only for Nothing or an exception.
	''' </summary>
	Private Function ReadReceivedTags(ByVal oMsg As IXmlMessage, ByRef bSignature As Boolean, ByRef bCheckPerson As Boolean, ByVal IsBonus As Boolean) As Boolean
		' Reads the data received from the terminal into the response message
		Dim bytes As Byte()

		Try
			If oMsg Is Nothing Then Return False

			' Both flags start False so that no value from an earlier call leaks into this one.
			bSignature = False
			bCheckPerson = False

			Dim iTransactionStatus As Int32
			Dim iTip As Int32
			Dim sCardType As String
			Dim sTransactionData As String
			Dim sSignCheck As String
			Dim sIdMethod As String
			Dim sFinancialStatus As String
			Dim sReceiptText As String
			Dim ControlReceipt As String

			'Read input data
			With oMsg
				Select Case .Cmd
					Case XmlMessage.eCommand.Start_Response
						.SetAttributeValue("xLiteRs", "PosSeqNumber", sPosSequenceNumber)
						' A missing tag, or one that is not four bytes, gives -1, so iTip > 0 only
						' for a real tip.
						iTip = GetReceivedTag_Integer(eTag2Str(eTag.TipAmount))

						If iTip > 0 Then
							.SetAttributeValue("EftData", "Amount", GetReceivedTag_Integer(eTag2Str(eTag.AmountAuthorized)))
							.SetAttributeValue("EftData", "Tip", iTip)
						Else : .SetAttributeValue("EftData", "Amount", GetReceivedTag_Integer(eTag2Str(eTag.AmountAuthorized)))
						End If

						' CashBack reads -1 when the terminal sent no AmountOther.
						.SetAttributeValue("EftData", "CashBack", GetReceivedTag_Integer(eTag2Str(eTag.AmountOther)))
						.SetAttributeValue("EftData", "EFTId", Setting.MTMSID)

						' Card number and card name are set only when the tag exists and is not
						' empty after cutting at the first zero byte.
						If GetReceivedTag(eTag2Str(eTag.Pan), bytes, True) Then .SetAttributeValue("EftData", "CardNumber", GeneralConvert.Bytes2String(bytes))

						.SetAttributeValue("EftData", "CardValid", "")
						' CardValid is reset to empty first, then set to the first four hex digits
						' when present.
						Dim sCardValid As String = GetReceivedTag_Hex(eTag2Str(eTag.CardValid))
						If sCardValid <> "" Then .SetAttributeValue("EftData", "CardValid", Left(sCardValid, 4))

						.SetAttributeValue("EftData", "AID_Version", "-")

						If GetReceivedTag(eTag2Str(eTag.PaymentApplicationName), bytes, True) Then .SetAttributeValue("EftData", "CardName", GeneralConvert.EFT2Str(GeneralConvert.Bytes2String(bytes)))
						.SetAttributeValue("EftData", "UsageMethodName", "")
						.SetAttributeValue("EftData", "UsageIsPayment", "1")
						.SetAttributeValue("EftData", "BranchCode", "")
						.SetAttributeValue("EftData", "AppCrypt", "")
						If GetReceivedTag(eTag2Str(eTag.AuthCode), bytes) Then .SetAttributeValue("EftData", "AuthCode", GeneralConvert.Bytes2String(bytes))
						' These values drive the mappings below; missing tags give "" or -1, which
						' fall to the Case Else and failure branches.
						sCardType = GetReceivedTag_Hex(eTag2Str(eTag.UsageMethod))
						sSignCheck = GetReceivedTag_String(eTag2Str(eTag.IdMethod), False)
						iTransactionStatus = GetReceivedTag_Integer(eTag2Str(eTag.TransactionStatus))
						sTransactionData = GetReceivedTag_Hex(eTag2Str(eTag.TransactionData))
						sFinancialStatus = GetReceivedTag_Hex(eTag2Str(eTag.FinancialStatus))

						' FinancialStatus decides RetryStatus and whether a refund may register
						' loyalty: 01 gives 0 and allowed, 81 gives 1 and allowed, 82 or 83 give 1
						' and not allowed, anything else gives 0 and not allowed.
						Select Case sFinancialStatus
							Case "01"
								.SetAttributeValue("EftData", "RetryStatus", "0")
								bLoyaltyRefund = True
							Case "81"
								.SetAttributeValue("EftData", "RetryStatus", "1")
								bLoyaltyRefund = True
							Case "82", "83"
								.SetAttributeValue("EftData", "RetryStatus", "1")
								bLoyaltyRefund = False
							Case Else
								.SetAttributeValue("EftData", "RetryStatus", "0")
								bLoyaltyRefund = False
						End Select

						' UsageMethod 01 (contact) and any unknown value both report 3; 02
						' (contactless) reports 5.
						Select Case sCardType
							Case "01"
								'Contact
								.SetAttributeValue("EftData", "UsageMethod", "3")
							Case "02"
								'Contactless
								.SetAttributeValue("EftData", "UsageMethod", "5")
							Case Else
								'Unspecified
								.SetAttributeValue("EftData", "UsageMethod", "3")
						End Select

						Dim iSentTransactionType As Int32 = -1
						' Takes the first byte of the sent type, for example 16 for sale
						' completion (&H10) or 18 for top-up authorization (&H12), and -1 if the
						' tag is missing.
						If oSentTags.ReadTAG(eTag2Str(eTag.TransactionType), bytes) Then iSentTransactionType = bytes(0)

						Select Case sSignCheck
							Case "A", "a"
								.SetAttributeValue("EftData", "CVM", GetTextByEnum(eMessages.LiteMsgPin))
							Case "/"
								.SetAttributeValue("EftData", "CVM", GetTextByEnum(eMessages.LiteMsgNoCVM))
							Case Else
								.SetAttributeValue("EftData", "CVM", GetTextByEnum(eMessages.LiteMsgSign))
						End Select

						' Signature and identity checks apply only to approved transactions
						' verified by neither PIN ("A"/"a") nor no-CVM ("/"). The attributes still
						' say Yes for types 16 and 18, but no signature is asked for them.
						If UCase(sSignCheck) <> "A" AndAlso sSignCheck <> "/" AndAlso iTransactionStatus = 0 Then
							.SetAttributeValue("EftData", "EnableCheckPerson", "Yes")
							.SetAttributeValue("EftData", "EnableSignature", "Yes")
							If iSentTransactionType = 16 Or iSentTransactionType = 18 Then
								bSignature = False
							Else : bSignature = True
							End If
						Else
							.SetAttributeValue("EftData", "EnableCheckPerson", "No")
							.SetAttributeValue("EftData", "EnableSignature", "No")
						End If

						sIdMethod = GetReceivedTag_Hex(eTag2Str(eTag.IdentityCheck))
						' The identity check comes only from IdentityCheck value 01, whatever CVM
						' was used.
						If sIdMethod = "01" Then bCheckPerson = True

						'Transaction Data
						If Setting.TransactionData = True Then
							' With the TransactionData setting on, the attribute is always
							' written, empty when the terminal sent none; with it off, the
							' attribute is left out.
							If sTransactionData <> "" Then
								.SetAttributeValue("EftData", "TransactionData", sTransactionData)
								Log.Debug("TransactionData Added")
							Else : .SetAttributeValue("EftData", "TransactionData", "")
							End If
						End If

						' The two-byte IssuerId, or -1 when it is missing or of another length.
						.SetAttributeValue("EftData", "VelveroFileID", GetReceivedTag_Short(eTag2Str(eTag.IssuerId)))

						'Creating receipts from receipt lines
						If Setting.CustomerReceipt = 0 Then
							' A setting of 0 means the receipt is not taken from a terminal tag,
							' so it is built from the other tags.
							.SetAttributeValue("EftData", "CustomerReceipt", CreateReceipt(True))
						ElseIf GetReceivedTag(eTag2Str(Setting.CustomerReceipt), bytes, True, True) Then
							' The text is cut at a zero byte only when its last byte is zero.
							sReceiptText = GeneralConvert.Bytes2String(bytes)
							sReceiptText = GeneralConvert.EFT2Str(sReceiptText, Setting.ForcedConversion)
							' Stored before HandleReceipt, so that the loyalty steps can append to
							' the unformatted text.
							sCurrentCustomerReceipt = sReceiptText

							HandleReceipt(sReceiptText)
							' With a loyalty card registered, the receipt is held back except for
							' refunds (code "1"), because the loyalty steps in
							' Command1_ProcessMessage supply the receipts instead.
							If Not bBonusReceived Or sTransactionType = "1" Then
								.SetAttributeValue("EftData", "CustomerReceipt", sReceiptText)
							End If
						End If

						Select Case iTransactionStatus
							Case 0
								' Duplicate-check values: the amount from the sent tag, the POS
								' code (except for bonus calls) and the receipt id.
								iLastAmount = oSentTags.ReadTAG_Integer(eTag2Str(eTag.AmountAuthorized))
								If Not IsBonus Then
									iLastType = CInt(sTransactionType)
								End If

								If Setting.UseExtensions Then
									' With extensions, the receipt id is the four-byte
									' ReceiptReference read as an integer.
									iLastReceipt = oSentTags.ReadTAG_Integer(eTag2Str(eTag.ReceiptReference))
								Else
									Try
										' Without extensions, the three ArchiveID bytes go behind
										' a zero byte and their hex text is parsed with CInt, so
										' the digit text written by ReadSentTags is read back as a
										' number. A failure, for example when no ArchiveID was
										' sent, only logs and keeps the previous value.
										Dim arrLastReceipt() As Byte = {0, 0, 0, 0}
										Array.Copy(oSentTags.ReadTAG_Bytes(eTag2Str(eTag.ArchiveID)), 0, arrLastReceipt, 1, 3)
										iLastReceipt = CInt(GeneralConvert.Bytes2Hex(arrLastReceipt))
									Catch
										Log.Error("Failed to store last receipt")
									End Try
								End If

								oStats.TransactionOK += 1

								' The control receipt is added only for approved transactions,
								' built or read the same way as the customer receipt.
								If Setting.ControlReceipt = 0 Then
									.SetAttributeValue("EftData", "ControlReceipt", CreateReceipt(False))
								ElseIf GetReceivedTag(eTag2Str(Setting.ControlReceipt), bytes, True, True) Then
									ControlReceipt = GeneralConvert.Bytes2String(bytes)
									ControlReceipt = GeneralConvert.EFT2Str(ControlReceipt, Setting.ForcedConversion)
									sCurrentControlReceipt = ControlReceipt
									HandleReceipt(ControlReceipt)
									If Not bBonusReceived Or sTransactionType = "1" Then
										.SetAttributeValue("EftData", "ControlReceipt", ControlReceipt)
									End If
								End If

								.AddResponseStatus("0", "OK")


							Case Else
								' Marks the transaction as failed so that the loyalty steps are
								' skipped.
								bCancelTransaction = True
								oStats.TransactionFailed += 1
								Dim sStatusText As String = GeneralConvert.EFT2Str(GetReceivedTag_String(eTag2Str(eTag.StatusText)), Setting.ForcedConversion)

								' An empty or "OK" text says nothing about the failure, so the
								' Interrupted text replaces it without a dialog. A real text is
								' shown first and waited on.
								If sStatusText = "" OrElse sStatusText = "OK" Then
									sStatusText = GetTextByEnum(eMessages.Interrupted)
								Else
									SetDisplayTextAndWait(sStatusText)
								End If

								' Status code 29 (NotApproved) carrying the text.
								.AddResponseStatus(CStr(eMessages.NotApproved), sStatusText)
						End Select
				End Select
			End With

			Return True
		Catch
			Log.AppError("ReadReceivedTags")
			Return False
		End Try
	End Function
	''' <summary>
	''' Builds the response for three loyalty outcomes. GetCurrentReceiptTexts returns only the
	''' payment receipts, IsCashBonus reports the cash-bonus transaction with the first card's data,
	''' and otherwise the loyalty receipts are appended to the payment receipts. It returns False
	''' only for a loyalty transaction that was not approved, an exception, or Nothing, which lets
	''' the caller offer a retry.
	''' </summary>
	Private Function ReadReceivedTagsBonus(ByVal oMsg As IXmlMessage, ByVal GetCurrentReceiptTexts As Boolean, ByVal IsCashBonus As Boolean) As Boolean
		' Reads the bonus receipt texts without storing the transaction data
		Dim bytes As Byte()

		Try
			If oMsg Is Nothing Then Return False
			Dim iStatus As Integer

			'
			' Copy all received tags to output
			'
			With oMsg
				Select Case .Cmd
					Case XmlMessage.eCommand.Start_Response
						' HandleReceipt takes its argument ByRef, so in this mode the stored
						' fields themselves become formatted; both callers of this mode end the
						' loyalty flow right after.
						If GetCurrentReceiptTexts Then
							HandleReceipt(sCurrentControlReceipt)
							HandleReceipt(sCurrentCustomerReceipt)
							.SetAttributeValue("EftData", "ControlReceipt", sCurrentControlReceipt)
							.SetAttributeValue("EftData", "CustomerReceipt", sCurrentCustomerReceipt)

							Return True
						End If
						'
						' Cash bonus
						'
						If IsCashBonus Then
							' The amount is the one sent, UsageMethod 10 and UsageIsPayment 0 mark
							' the cash bonus, and the card data comes from LoyaltyCards column 0.
							.SetAttributeValue("EftData", "Amount", CStr(oSentTags.ReadTAG_Integer(eTag2Str(eTag.AmountAuthorized))))
							.SetAttributeValue("EftData", "VelveroFileID", LoyaltyCards(0, 0))
							.SetAttributeValue("EftData", "UsageMethod", "10")
							.SetAttributeValue("EftData", "UsageIsPayment", "0")
							.SetAttributeValue("EftData", "EFTId", Setting.MTMSID)
							.SetAttributeValue("EftData", "CardNumber", LoyaltyCards(1, 0))
							.SetAttributeValue("EftData", "CardName", LoyaltyCards(2, 0))
							.SetAttributeValue("EftData", "UsageMethodName", LoyaltyCards(2, 0))

							Dim ControlReceipt As String
							' The control receipt is cut at its first zero byte whatever its last
							' byte is, while the customer receipt below is cut only when it ends
							' in zero.
							If GetReceivedTag(eTag2Str(Setting.ControlReceipt), bytes, True, False) Then
								ControlReceipt = GeneralConvert.Bytes2String(bytes)
								ControlReceipt = GeneralConvert.EFT2Str(ControlReceipt, Setting.ForcedConversion)
								HandleReceipt(ControlReceipt)
								.SetAttributeValue("EftData", "ControlReceipt", ControlReceipt)
							End If

							Dim CustomerReceipt As String
							If GetReceivedTag(eTag2Str(Setting.CustomerReceipt), bytes, True, True) Then
								CustomerReceipt = GeneralConvert.Bytes2String(bytes)
								CustomerReceipt = GeneralConvert.EFT2Str(CustomerReceipt, Setting.ForcedConversion)
								HandleReceipt(CustomerReceipt)
								.SetAttributeValue("EftData", "CustomerReceipt", CustomerReceipt)
							End If

							' The cash bonus is reported OK without reading TransactionStatus; the
							' caller has already checked the terminal reply status.
							.AddResponseStatus("0", "OK")

							Return True
						End If
						'
						' Loyal customer
						'
						iStatus = GetReceivedTag_Integer(eTag2Str(eTag.TransactionStatus))

						' Loyalty was not approved. The POS still gets the payment receipts,
						' and False lets the caller offer a retry. Copies are handled, so that
						' a retry adds the bonus receipt to the stored receipts as they came.
						If iStatus <> 0 Then
							Dim sControlReceipt As String = sCurrentControlReceipt
							Dim sCustomerReceipt As String = sCurrentCustomerReceipt
							HandleReceipt(sControlReceipt)
							HandleReceipt(sCustomerReceipt)
							.SetAttributeValue("EftData", "ControlReceipt", sControlReceipt)
							.SetAttributeValue("EftData", "CustomerReceipt", sCustomerReceipt)

							' False makes the caller ask LoyaltyRegFailedMsg and resend; if the
							' user declines, these payment receipts stay in the response.
							Return False
						End If

						' Approved: each loyalty receipt is appended after a newline to the
						' unformatted payment receipt, and HandleReceipt formats the combined text
						' once. A missing loyalty receipt leaves the unformatted payment receipt.
						If GetReceivedTag(eTag2Str(Setting.ControlReceipt), bytes, True, True) Then
							Dim ControlReceipt As String = GeneralConvert.Bytes2String(bytes)
							ControlReceipt = GeneralConvert.EFT2Str(ControlReceipt, Setting.ForcedConversion)
							ControlReceipt = sCurrentControlReceipt & vbNewLine & ControlReceipt
							HandleReceipt(ControlReceipt)
							.SetAttributeValue("EftData", "ControlReceipt", ControlReceipt)
						Else : .SetAttributeValue("EftData", "ControlReceipt", sCurrentControlReceipt)
						End If

						If GetReceivedTag(eTag2Str(Setting.CustomerReceipt), bytes, True, True) Then
							Dim CustomerReceipt As String = GeneralConvert.Bytes2String(bytes)
							CustomerReceipt = GeneralConvert.EFT2Str(CustomerReceipt, Setting.ForcedConversion)
							CustomerReceipt = sCurrentCustomerReceipt & vbNewLine & CustomerReceipt
							HandleReceipt(CustomerReceipt)
							.SetAttributeValue("EftData", "CustomerReceipt", CustomerReceipt)
						Else : .SetAttributeValue("EftData", "CustomerReceipt", sCurrentCustomerReceipt)
						End If

				End Select
			End With

			Return True
		Catch
			Log.AppError("ReadReceivedTagsBonus")
			Return False
		End Try
	End Function

	''' <summary>
	''' Returns False for a key shorter than two characters or a missing tag. With
	''' bCheckIfNullTerminated, the trailing byte decides and overrides the bNullTerminated
	''' argument.
	''' </summary>
	Private Function GetReceivedTag(ByVal sTAG As String, ByRef sBytes As Byte(), Optional ByVal bNullTerminated As Boolean = False, Optional ByVal bCheckIfNullTerminated As Boolean = False) As Boolean
		'Read one tag of received tags into bytes. For string values 
		'	If bNullTerminated = True, the 0-terminations is removed
		'	If bCheckIfNullTerminated = True, the class tries to guess if value is 0-terminated

		Try
			If sTAG Is Nothing Then Return False
			If sTAG.Length < 2 Then Return False

			If oReceivedTags.ReadTAG(sTAG, sBytes) Then
				'There exists a tag in the message
				If bCheckIfNullTerminated Then
					'Let's see if value is 0-terminated
					If sBytes(sBytes.Length - 1) = 0 Then bNullTerminated = True Else bNullTerminated = False
				End If

				'Do we cut off ending 0s
				If bNullTerminated Then
					Dim bDivider As Byte() = {0}
					' Cuts at the position BytesFind returns for the zero byte; an empty result
					' means the field held only the terminator, and False is returned.
					sBytes = GeneralConvert.BytesCut(sBytes, GeneralConvert.BytesFind(sBytes, bDivider))
					'Check that the field was not empty
					If sBytes Is Nothing OrElse sBytes.Length < 1 Then Return False
					Return True
				End If

				'no need to cut ending zerobytes
				Return True

			Else
				'the tag does not exist
				Return False
			End If
		Catch
			Log.AppError("GetReceivedTag")
			Return False
		End Try
	End Function
	Private Function GetReceivedTag_String(ByVal sTAG As String, Optional ByVal bNullTerminated As Boolean = False) As String
		' Return the value of one tag of received tags as string.
		Dim sBytes As Byte()

		Try
			If sTAG Is Nothing Then Return False
			If sTAG.Length < 2 Then Return False

			If GetReceivedTag(sTAG, sBytes, bNullTerminated) Then
				Return GeneralConvert.Bytes2String(sBytes)
			Else : Return ""
			End If
		Catch
			Log.AppError("GetReceivedTag_String")
			Return ""
		End Try
	End Function
	''' <summary>
	''' Only a tag of exactly four bytes counts. A one-byte TransactionStatus, for example, gives
	''' -1, which every caller comparing with 0 treats as a failure.
	''' </summary>
	Private Function GetReceivedTag_Integer(ByVal sTAG As String) As Int32
		'Return the value of one tag of received tags as integer. -1=Missing or not integer
		Dim bytes As Byte()

		Try
			If sTAG Is Nothing Then Return False
			If sTAG.Length < 2 Then Return False

			If GetReceivedTag(sTAG, bytes) Then
				If bytes Is Nothing OrElse bytes.Length <> 4 Then Return -1
				Return GeneralConvert.Bytes2Int(bytes)
			Else
				Return -1
			End If
		Catch
			Log.AppError("GetReceivedTag_Integer")
			Return -1
		End Try
	End Function
	''' <summary>
	''' Same rule with exactly two bytes; used for IssuerId.
	''' </summary>
	Private Function GetReceivedTag_Short(ByVal sTAG As String) As Short
		'Return the value of one tag of received tags as short. -1=Missing or not short
		Dim bytes As Byte()

		Try
			If sTAG Is Nothing Then Return False
			If sTAG.Length < 2 Then Return False

			If GetReceivedTag(sTAG, bytes) Then
				If bytes Is Nothing OrElse bytes.Length <> 2 Then Return -1
				Return GeneralConvert.Bytes2Short(bytes)
			Else
				Return -1
			End If
		Catch
			Log.AppError("GetReceivedTag_Short")
			Return -1
		End Try
	End Function

	''' <summary>
	''' Hex text of the raw bytes with no zero cutting, or "" when the tag is missing.
	''' </summary>
	Private Function GetReceivedTag_Hex(ByVal sTAG As String) As String
		' Return the value of one tag of received tags as Hex.
		Dim sBytes As Byte()

		Try
			If sTAG Is Nothing Then Return False
			If sTAG.Length < 2 Then Return False

			If GetReceivedTag(sTAG, sBytes) Then
				Return GeneralConvert.Bytes2Hex(sBytes)
			Else : Return ""
			End If
		Catch
			Log.AppError("GetReceivedTag_Hex")
			Return ""
		End Try
	End Function
	''' <summary>
	''' Resets the per-transaction state before a new start request and around the terminal
	''' maintenance commands. The duplicate-check values, bRetry, bReceiptOpen and the transaction
	''' code survive, because the next request's duplicate check and receipt handling depend on
	''' them.
	''' </summary>
	Private Sub ClearTransactionData()
		' Clears the current transaction data

		Try
			bBonusReceived = False
			bCashBonusStarted = False
			bCancelTransaction = False
			bLoyaltyRefund = False
			sCurrentCustomerReceipt = ""
			sCurrentControlReceipt = ""
			LoyaltyCardCounter = 0
			sPosSequenceNumber = ""
			' A fresh 3 x 4 array drops the previous transaction's cards.
			LoyaltyCards = Nothing
			LoyaltyCards = New String(2, 3) {}

			'clear the tags
			While oSentTags.Count > 0
				oSentTags.DeleteTag(0)
			End While

			While oReceivedTags.Count > 0
				oReceivedTags.DeleteTag(0)
			End While

		Catch
			Log.AppError("ClearTransactionData")
		End Try
	End Sub
	''' <summary>
	''' Builds a receipt from the received and sent tags when the terminal sends no receipt text,
	''' and for error answers. The customer copy shows the last four card digits; the control copy
	''' adds the transaction type, the amount, the full card number and the signature approval
	''' lines.
	''' </summary>
	Private Function CreateReceipt(ByVal bCustomer As Boolean) As String
		' Create receipt text from tag data

		Dim sTextReference As String

		Dim sCardNumber As String

		Dim sOnlineAuth As String

		Dim sCardType As String

		Dim sPaymentApplicationName As String
		Dim iTip As Integer

		Dim sUsedVerificationMethod As String

		Try

			Dim sBuilder As New Text.StringBuilder

			'Adding Terminal info: Terminal ID
			sBuilder.Append(AddReceiptText(GetTextByEnum(eMessages.TermInfo), GetReceivedTag_String(eTag2Str(eTag.TerminaID), True) & "-" & MTMSTools.GeneralConvert.PoistaEtuMerkki(GetReceivedTag_String(eTag2Str(eTag.CardAcceptorCode), False), "0"), bCustomer) & vbNewLine)

			'Creating receipt
			sCardNumber = GetReceivedTag_String(eTag2Str(eTag.Pan), True)

			If Not bCustomer Then
				sBuilder.Append(vbNewLine)
				'Adding transaction type and amount
				Select Case oSentTags.ReadTAG_Integer(eTag2Str(eTag.TransactionType))
					' Only purchase (0) and refund (5) get a type line; other types print none.
					Case 0
						sBuilder.Append(GetTextByEnum(eMessages.Purchace) & vbNewLine)
					Case 5
						sBuilder.Append(GetTextByEnum(eMessages.Refund) & vbNewLine)
				End Select

				iTip = GetReceivedTag_Integer(eTag2Str(eTag.TipAmount))

				' The amount line includes the tip, so 1000 plus a tip of 200 prints 12,00.
				If iTip > 0 Then
					sBuilder.Append(AddReceiptText(GetTextByEnum(eMessages.Amount), CreateDisplayAmount(CStr(oSentTags.ReadTAG_Integer(eTag2Str(eTag.AmountAuthorized)) + iTip)), bCustomer) & vbNewLine)
				Else : sBuilder.Append(AddReceiptText(GetTextByEnum(eMessages.Amount), CreateDisplayAmount(CStr(oSentTags.ReadTAG_Integer(eTag2Str(eTag.AmountAuthorized)))), bCustomer) & vbNewLine)
				End If

				sBuilder.Append(vbNewLine)

				If sCardNumber <> "" Then
					'Adding CardNumber
					sBuilder.Append(AddReceiptText(GetTextByEnum(eMessages.CardNumber), sCardNumber, bCustomer) & vbNewLine)
				End If
			Else
				' Right of "1234567812345678" with 4 gives "5678".
				If sCardNumber <> "" Then
					'Adding the last digits of the CardNumber
					sBuilder.Append(AddReceiptText(GetTextByEnum(eMessages.CardNumber), Right(sCardNumber, 4), bCustomer) & vbNewLine)
				End If
			End If

			'Adding AppName (PaymentApplicationName)
			sPaymentApplicationName = GetReceivedTag_String(eTag2Str(eTag.PaymentApplicationName), True)
			' The single-argument AddReceiptText wraps the application name to the receipt width.
			sBuilder.Append(AddReceiptText(sPaymentApplicationName, bCustomer) & vbNewLine)

			sCardType = GetReceivedTag_String(eTag2Str(eTag.CardReadingMethod), False)
			sOnlineAuth = GetReceivedTag_String(eTag2Str(eTag.OnlineIndicator), False)
			Select Case sCardType
				' Only reading method "C" adds the AID, TVR and TSI lines.
				Case "C"
					'Adding AID (Application ID)
					sBuilder.Append(AddReceiptText(GetTextByEnum(eMessages.AID), GetReceivedTag_Hex(eTag2Str(eTag.AID)), bCustomer) & vbNewLine)
					'Adding Tvr & TSI
					sBuilder.Append(AddReceiptText("TVR:" & GetReceivedTag_Hex(eTag2Str(eTag.TVR)) & " TSI:" & GetReceivedTag_Hex(eTag2Str(eTag.TSI)), bCustomer) & vbNewLine)

			End Select

			' A missing status reads -1 and takes the Else branch.
			If GetReceivedTag_Integer(eTag2Str(eTag.TransactionStatus)) = 0 Then
				'Adding SignOrPin 
				sUsedVerificationMethod = GetReceivedTag_String(eTag2Str(eTag.IdMethod), False)
				Select Case sUsedVerificationMethod
					' PIN ("A" or "a") prints PinUsed on both copies; any other value counts as
					' signature.
					Case "A", "a"

						sBuilder.Append(AddReceiptText(GetTextByEnum(eMessages.PinUsed), bCustomer) & vbNewLine)

					Case Else
						If bCustomer Then

							sBuilder.Append(AddReceiptText(GetTextByEnum(eMessages.SignUsed), bCustomer) & vbNewLine)

						Else
							' The control copy gets the signature approval line, plus an identity
							' check line unless the online indicator is "D" or the type is refund
							' (5).
							sBuilder.Append(AddReceiptText(GetTextByEnum(eMessages.SignApprovalMsg), bCustomer) & vbNewLine)

							'Adding Check person ID
							If sOnlineAuth <> "D" AndAlso oSentTags.ReadTAG_Integer(eTag2Str(eTag.TransactionType)) <> 5 Then
								sBuilder.Append(AddReceiptText(GetTextByEnum(eMessages.IdentityCheck), bCustomer) & vbNewLine)
							End If

						End If

				End Select

			Else
				' A failed transaction prints the status text, or Interrupted when there is none.
				sTextReference = GeneralConvert.EFT2Str(GetReceivedTag_String(eTag2Str(eTag.StatusText)))
				If sTextReference <> "" Then
					sBuilder.Append(AddReceiptText(sTextReference, bCustomer) & vbNewLine)
				Else
					sBuilder.Append(AddReceiptText(GetTextByEnum(eMessages.Interrupted), bCustomer) & vbNewLine)
				End If
			End If

			'adding reference
			sTextReference = GetReceivedTag_Hex(eTag2Str(eTag.ArchiveID))
			' The reference is the ArchiveID hex, so it appears only for requests sent without
			' extensions.
			If sTextReference <> "" Then
				sBuilder.Append(AddReceiptText(GetTextByEnum(eMessages.Reference), sTextReference, bCustomer) & vbNewLine)
			End If

			'Adding Auth code
			If sOnlineAuth = "D" Then
				' Online ("D") authorisations add "AuthCode-ResponseCode".
				sBuilder.Append(AddReceiptText(GetTextByEnum(eMessages.Auth), GetReceivedTag_String(eTag2Str(eTag.AuthCode), False) & "-" & GetReceivedTag_String(eTag2Str(eTag.AuthResponseCode), False), bCustomer) & vbNewLine)
			End If

			Dim sReceipt As String = sBuilder.ToString

			'Convert eftletters to dos characters if requested
			If Setting.ReceiptConvertToDos = True Then Me.ConvertToDos(sReceipt)

			'Create receipt XML if requested
			If Setting.w3cXML = True Then sReceipt = GeneralConvert.Str2Xml(sReceipt)

			'Remove Printer related control characters if needed
			If Setting.CompactReceipt = False Then Me.RemovePrinterControlChars(sReceipt)

			' The lines already end in CR LF, so the carriage returns go to a copy that is not
			' used; each LF would otherwise become CR CR LF.
			If Setting.AddCarriageReturn = True Then Me.AddCarriageReturn(sBuilder.ToString)

			'Create receipt
			Return sReceipt

		Catch
			Log.AppError("CreateReceipt")
			Return ""
		End Try

	End Function
	''' <summary>
	''' Formats minor units with a comma before the last two digits: "1234" gives "12,34", "50"
	''' gives "0,50", "5" gives "0,05", and "" gives "0,00".
	''' </summary>
	Private Function CreateDisplayAmount(ByVal sData As String) As String
		'Create displayble amount string "x,xx "
		Try
			If sData Is Nothing Then Return ""

			If sData.Length > 2 Then
				Return Mid(sData, 1, sData.Length - 2) & "," & Mid(sData, sData.Length - 1, 2)
			ElseIf sData.Length = 2 Then
				Return "0," & sData
			ElseIf sData.Length = 1 Then
				Return "0,0" & sData
			Else
				Return "0,00"
			End If
		Catch
			Log.AppError("CreateDisplayAmount")
			Return ""
		End Try
	End Function
	''' <summary>
	''' Puts the title on the left and pads the data to the customer or control width; empty data
	''' returns only the title. At width 32, the title "Amount" (6 characters) leaves 26, which is
	''' passed to TeeEtuMerkki with a space. When title plus data exceed the width, they go on two
	''' lines without padding.
	''' </summary>
	Private Function AddReceiptText(ByVal sTitle As String, ByVal sData As String, ByVal bCustomer As Boolean) As String
		' Add single-row receipt line
		Dim iLineWidth As Integer
		Try
			If bCustomer = True Then
				iLineWidth = Setting.CustomerReceiptWidth
			Else
				iLineWidth = Setting.ControlReceiptWidth
			End If

			If sData Is Nothing OrElse sData = "" Then
				Return sTitle
			End If

			'Checking that length is not more than allowed
			If sTitle.Length + sData.Length > iLineWidth Then
				'if length is greater than max, then adding to next row
				Log.Write("Receipt data too long: data moved to next row")
				Return sTitle & vbCrLf & sData
			End If

			Dim iMerkit As Integer = iLineWidth - sTitle.Length
			Return sTitle & MTMSTools.GeneralConvert.TeeEtuMerkki(sData, " ", iMerkit)
		Catch
			Log.AppError("AddSingleRowReceiptText")
			Return ""
		End Try
	End Function
	''' <summary>
	''' Splits text to the receipt width. A 70-character text with no line break, at width 32,
	''' becomes lines of 32, 32 and 6. When a line break lies within the width, the text up to it is
	''' taken by CutString instead.
	''' </summary>
	Private Function AddReceiptText(ByVal sData As String, ByVal bCustomer As Boolean) As String
		' If data is too long, it's divided to new rows.
		' If data contains CrLf', so the chars are by passed and next parts of the data is as new row
		Dim iLineWidth As Integer

		Try
			If bCustomer Then
				iLineWidth = Setting.CustomerReceiptWidth
			Else
				iLineWidth = Setting.ControlReceiptWidth
			End If

			Dim sb As New Text.StringBuilder

			' The loop ends only if sData shrinks each pass; a last piece no longer than the
			' width, even one with line breaks, is appended as it is.
			While sData.Length > iLineWidth
				' The data is too long

				If InStr(sData, vbNewLine) = 0 OrElse InStr(sData, vbNewLine) > iLineWidth Then
					' There is no control char in next row
					sb.Append(Left(sData, iLineWidth) & vbNewLine)   ' add characters
					sData = Mid(sData, iLineWidth + 1)
				Else
					' There is a control char in next row
					sb.Append(MTMSTools.GeneralConvert.CutString(sData, vbNewLine) & vbNewLine)
				End If

			End While

			' Here data is shorter than the maxline width
			' Add the rest of the text
			If sData.Length > 0 Then
				sb.Append(sData)
			End If

			' Return the results
			Return sb.ToString()

		Catch
			Log.AppError("AddReceiptText")
			Return ""
		End Try

	End Function
	''' <summary>
	''' Formats a terminal receipt in place through the ByRef argument. The final LF is added first,
	''' so that AddCarriageReturn later gives it a CR too; the remaining steps follow the same order
	''' as the end of CreateReceipt.
	''' </summary>
	Private Function HandleReceipt(ByRef sReceiptData As String) As Boolean
		'Handle given text lines and terminate with LineChange
		Try

			'Add last line change char if missed
			Me.AddLastLineChange(sReceiptData)

			'Convert eftletters to dos characters if requested
			If Setting.ReceiptConvertToDos = True Then Me.ConvertToDos(sReceiptData)

			'Create receipt XML if requested
			If Setting.w3cXML = True Then sReceiptData = GeneralConvert.Str2Xml(sReceiptData)

			'Remove Printer related control characters if needed
			If Setting.CompactReceipt = False Then Me.RemovePrinterControlChars(sReceiptData)

			'Add carriage return characters to receipt
			If Setting.AddCarriageReturn = True Then Me.AddCarriageReturn(sReceiptData)

			Return True
		Catch
			Log.AppError("HandleReceipt")
			Return False
		End Try
	End Function

#End Region

#Region " Implements IApplication"

	''' <summary>
	''' Setting the id also renames the log: 20900 keeps "AppECR", while 20901, for example, gives
	''' "AppECR.20901".
	''' </summary>
	Public Property ApplicationID() As Int32 Implements IApplication.ApplicationID
		Get
			Return Setting.ApplicationID
		End Get
		Set(ByVal iValue As Int32)
			Setting.ApplicationID = iValue
			If Setting.ApplicationID = iDefaultApplicationID Then
				Log.ShortName = sDefaultShortName
			Else
				Log.ShortName = "AppECR." & Setting.ApplicationID
			End If
		End Set
	End Property

	Public ReadOnly Property Name() As String Implements IApplication.Name
		Get
			If Setting.DebugMode Then Return sLongName & " (DebugMode)"
			Return sLongName
		End Get
	End Property

	Public Sub NotifyConnectionClose(ByVal sConnectioName As String, ByVal lConnectionID As Long) Implements IApplication.NotifyConnectionClose
	End Sub
	''' <summary>
	''' Clients cannot be added to this application; the result is False for any node.
	''' </summary>
	Public Function AddClient(ByRef oNodeSettings As System.Xml.XmlNode) As Boolean Implements IApplication.AddClient
		Return False
	End Function
	Public Sub NotifyConnectionOpen(ByVal sConnectionName As String, ByVal lConnectionID As Long) Implements IApplication.NotifyConnectionOpen
	End Sub

	''' <summary>
	''' Marks the application running, registers for update commands unless first-use setup is on,
	''' and loads the language texts through CheckFiles. It returns True even when no texts load.
	''' </summary>
	Public Function ServerStart() As Boolean Implements IApplication.ServerStart
		' Change values in every application
		Try
			bApplicationRunning = True

			Log.Write("Start " & Name)

			'create registration to TMS application
			If Not Setting.FirstUseInstall Then
				RegisterMTMSUpdate()
			End If

			'create app dir if needed
			CheckFiles()

			Return True
		Catch
			Log.AppError("ServerStart")
			Return False
		End Try
	End Function
	Public Function ServerStop() As Boolean Implements IApplication.ServerStop
		Try
			bApplicationRunning = False

			Log.Write("Stop " & Name)
			Return True
		Catch
			Log.AppError("ServerStop")
			Return False
		End Try
	End Function


	''' <summary>
	''' Entry point for host commands. Command 1 carries the POS XML; 100 to 103 run TMS and
	''' terminal maintenance; 261 stores a loyalty card; 5000 to 5005 answer the update protocol;
	''' 5006 to 5009 cancel, open the magstripe, set the language or end a cash-bonus wait. Only 1
	''' and 101 to 103 take oMux, so the others can run while a transaction waits, which the
	''' cash-bonus loop relies on.
	''' </summary>
	Public Function Command(ByVal lConnectionID As Long, ByRef oCommand As IMTMSCommand) As IMTMSResponse Implements IApplication.Command
		Try

			If bApplicationRunning = False Then Return MTMSResponse.Status_NotAvailable
			oStats.Command += 1

			Select Case oCommand.Command
				Case 1
					'BeginTransaction
					If Not Setting.InstallationDone Then
						' The first start request after install runs the installation, and a
						' failure answers NotAvailable.
						If Not FirstUseInstallation() Then
							Return MTMSResponse.Status_NotAvailable
						End If

						'send the end of installation to the server
						Dim oResp As IMTMSResponse
						' Reports the end of installation to application 0 with command 20002. The
						' request is then answered by MTMSRestart_ProcessMessage, which tells the
						' POS that the server is restarting.
						RaiseEvent CommandRedirect(0, ApplicationID, 0, New MTMSCommand(20002), oResp)

						If Not oResp.Status = MTMSStatus.OK Then
							Log.Write("Installation aborted or failed. MTMS Server not restarted")
							Return MTMSResponse.Status_NotAvailable
						End If

						Return MTMSRestart_ProcessMessage(oCommand.Data)
					Else
						Return Command1_ProcessMessage(oCommand.Data)
					End If

				Case 100
					'Request parameters from TMS
					Return Command_RequestParamsFromTMS()
				Case 101
					'End of day
					If DoEndOfDay() Then
						Return MTMSResponse.Status_OK
					Else : Return MTMSResponse.Status_FAILED
					End If

				Case 102
					'Send OffLine transactions
					If SendOffLineTransactions() Then
						Return MTMSResponse.Status_OK
					Else : Return MTMSResponse.Status_FAILED
					End If

				Case 103
					'Get BankParameters
					If GetBankParameters() Then
						Return MTMSResponse.Status_OK
					Else : Return MTMSResponse.Status_FAILED
					End If

				' The data is the BonusRq XML. Success sets bBonusReceived, which ends a
				' cash-bonus wait and enables the loyalty step after the payment.
				Case 261 'Loyalty card registration
					If Not InsertLoyaltyCards(oCommand.Data) Then
						Return MTMSResponse.Status_FAILED
					Else
						bBonusReceived = True
						Return MTMSResponse.Status_OK
					End If

				Case 5000
					'MTMS Query Parameter filelist
					Return Command_QueryParameterFileList(oCommand.Data)

				Case 5001
					'MTMS Write parameter file
					Return Command_WriteParameterFile(oCommand.Data)

				Case 5002
					Return Command_AllowParameterUpdate()

				Case 5003
					' MTMS Allow program update
					Return Command_AllowProgramUpdate()

				Case 5004
					'MTMS Begin Program Update
					Return Command_BeginProgramUpdate()

				Case 5005
					'MTMS Query Clients
					Return Command_QueryClients()

				Case 5006
					' Cancelling also ends a cash-bonus wait in Command1_ProcessMessage, which
					' then answers Interrupted.
					If bCashBonusStarted Then
						bCashBonusStarted = False
					End If
					' Without extensions nothing is sent to the terminal, and the cancel reports
					' OK.
					If CancelTransaction() Then
						bCancelTransaction = True
						Return MTMSResponse.Status_OK
					Else
						Return MTMSResponse.Status_FAILED
					End If

				Case 5007
					If OpenMagstripe() Then
						Return MTMSResponse.Status_OK
					Else
						Return MTMSResponse.Status_FAILED
					End If

				Case 5008
					'MTMS set language command
					Setting.Language = GeneralConvert.Bytes2String(oCommand.Data)
					' CheckFiles reloads the language file for the new language; it returns True
					' even when no texts match, leaving arrMessages Nothing.
					If CheckFiles() Then
						Return MTMSResponse.Status_OK
					Else
						Return MTMSResponse.Status_FAILED
					End If

				Case 5009
					'CheckSignature
					If bCashBonusStarted Then
						bCashBonusStarted = False
					End If
					' 5009 only ends a cash-bonus wait, and it answers OK either way.
					Return MTMSResponse.Status_OK

				Case Else
					'Unknown command
					oStats.UnknownCommand += 1
					Log.Write("UnknownCommand", lConnectionID)
					Return MTMSResponse.Status_UnknownCommand
			End Select
		Catch
			Log.AppError("Command", lConnectionID)
			Return MTMSResponse.Status_FAILED
		End Try
	End Function

#End Region

#Region " Command_ Functions"
	''' <summary>
	''' Runs one till request end to end: the card payment, the optional loyalty steps and the
	''' receipts. The Finally block closes the GUI once oMux is taken, and always releases oMux.
	''' This includes the early returns made before the mutex was taken; ReleaseMutex then
	''' returns False because this thread is not the owner.
	''' </summary>
	Private Function Command1_ProcessMessage(ByVal sData As Byte()) As IMTMSResponse
		Dim Resp As IMTMSResponse
		Dim sMTMSOut As String
		Dim bCheckCardHolder As Boolean
		Dim bSignature As Boolean
		Dim oMan As ManCommand
		Dim arrBytes As Byte()
		Dim RespClose As IMTMSResponse
		Dim iWaitDialogSelectionState As Int32
		' Tells the Finally block whether this call took oMux and so may close the GUI.
		Dim bMuxTaken As Boolean

		Try
			' Parses the POS XML; a parse failure answers FAILED with no XML.
			Dim oMessage As IXmlMessage = New XmlLite

			' Create xml objects
			If Not oMessage.MessagePut(GeneralConvert.Bytes2String(sData)) Then
				Log.Write("Can not open XML: " & GeneralConvert.Bytes2String(sData))
				Return MTMSResponse.Status_FAILED
			Else : Log.Write(oMessage.DebugMessage)
			End If

			Dim oResp As IXmlMessage = New XmlLite
			' Response message for the same command, filled by the steps below or by
			' ReturnFromError.
			oResp.MessagePut(XmlMessage.eDirection.Response, oMessage.Cmd)

			' When another transaction or maintenance command holds the terminal, the POS gets
			' MutexNotReleased with RetryStatus 1.
			If Not oMux.WaitOne(Setting.WaitMutexTimeout) Then
				' Mux was not released
				Return ReturnFromError(eMessages.MutexNotReleased, oResp)
			End If
			bMuxTaken = True

			Select Case oMessage.Cmd

				Case XmlMessage.eCommand.Start_Request_Response
					'Show the GUI
					RaiseEvent CommandRedirect(Setting.GuiAppId, ApplicationID, 0, New MTMSCommand(1), Resp)

					' From here on, errors return through ReturnFromError, which also closes any
					' open terminal receipt.
					If Not Resp.Status = MTMSStatus.OK Then
						'Problems when opening a window
						Log.Write("Failed to show GUI. Terminal response status:" & Resp.Status.ToString)
						Return ReturnFromError(eMessages.FailedToShowGui, oResp)
					End If

					'Reseting the transaction data
					ClearTransactionData()

					If Not ReadSentTags(oMessage) Then
						'reading required tags failed
						Return ReturnFromError(eMessages.XMLFailed, oResp)
					End If

					'Double checking
					If Not bRetry Then
						' Duplicate check example: after an approved receipt 123 with amount 1000
						' and code 0, a new request with the same three values counts as a repeat.
						' With confirmation enabled the user may accept it; otherwise the display
						' explains and the request is rejected with DoubleCheck.
						If Setting.AskDoubleCheckConfirm = True AndAlso Setting.DoubleChecker = True Then
							' Compares the POS attributes with the receipt id, amount and
							' transaction code stored at the last approved transaction; VB
							' converts the strings for the comparison.
							If oMessage.GetAttributeValue("PosData", "ReceiptId") = iLastReceipt AndAlso oMessage.GetAttributeValue("PosData", "Amount") = iLastAmount AndAlso oMessage.GetAttributeValue("PosData", "TransactionCode") = iLastType Then
								If Not GetConfirm(Me.GetTextByEnum(ECRInterface.eMessages.DoubleCheckText)) Then
									Return ReturnFromError(ECRInterface.eMessages.DoubleCheck, oResp)
								End If
							End If
						ElseIf Setting.DoubleChecker = True AndAlso oMessage.GetAttributeValue("PosData", "ReceiptId") = iLastReceipt AndAlso oMessage.GetAttributeValue("PosData", "Amount") = iLastAmount AndAlso oMessage.GetAttributeValue("PosData", "TransactionCode") = iLastType Then
							SetDisplayTextAndWait(GetTextByEnum(ECRInterface.eMessages.DoubleCheck))
							Return ReturnFromError(ECRInterface.eMessages.DoubleCheck, oResp)
						End If
					End If

					'getting the receipt id
					Dim iReceipt As Int32 = oMessage.GetAttributeValue("PosData", "ReceiptId")
					'making sure that the receipt is not open
					Dim eReceiptStatus As MTMSStatus = ReceiptOpen(iReceipt)
					' AlreadyExists from the terminal means a receipt is still open there; it is
					' force-closed and the open is retried once.
					If eReceiptStatus = MTMSStatus.AlreadyExists Then
						ReceiptClose(True)
						eReceiptStatus = ReceiptOpen(iReceipt)
					End If

					' ReceiptOpen returns OK when UseExtensions is off, so this check can only
					' fail with extensions.
					If eReceiptStatus <> MTMSStatus.OK Then
						Return ReturnFromError(eMessages.SendReceiveFailed, oResp)
					End If

					' Local copy consumed by the cash-bonus wait loop below.
					Dim iTimeout As Int32 = Setting.WaitDialogTimeout

					If Setting.BonusQuestion Then

						' GetConfirmInt gives 1 for card payment (which falls through to the
						' normal payment), 2 for cash bonus, 3 when the GUI request failed, and 0
						' for no valid choice.
						iWaitDialogSelectionState = GetConfirmInt(GetTextByEnum(ECRInterface.eMessages.ChooseCardUseMethod))

						If iWaitDialogSelectionState = 2 Then

							'Start cash bonus collection
							bCashBonusStarted = True

							'Wait for signal for bonus received

							SetDisplayText(GetTextByEnum(ECRInterface.eMessages.ReadLoyaltyCard))

							' Polls every 100 ms until a card arrives (command 261), the time runs
							' low, or a cancel clears bCashBonusStarted. With the default budget
							' of 60000 ms, the loop stops after 581 passes with iTimeout at 1900,
							' roughly 58 seconds.
							Do
								iTimeout -= 100
								System.Threading.Thread.Sleep(100)
							Loop Until bBonusReceived Or iTimeout < 2000 Or Not bCashBonusStarted

							' Cancel is checked first, so a cancel and a timeout together answer
							' Interrupted.
							If bCashBonusStarted = False Then
								Log.Write("User Cancelled in read loyal customer.")
								Return ReturnFromError(eMessages.Interrupted, oResp)
							End If

							If iTimeout <= 2000 Then
								Log.Write("Timeout in read loyal customer.")
								Return ReturnFromError(eMessages.WaitEventTimeOut, oResp)
							Else

								If bBonusReceived Then

									' The cash bonus replaces the card payment: purchases use type
									' &HA and other codes &HC, with receipt data 0 (compact) or 4.
									If oMessage.GetAttributeValue("PosData", "TransactionCode") = 0 Then

										oSentTags.WriteTAG(eTag2Tag(eTag.TransactionType), GeneralConvert.Byte2Bytes(&HA))
										If Setting.CompactReceipt = True Then oSentTags.WriteTAG(eTag2Tag(eTag.ReceiptDataInResponse), GeneralConvert.Byte2Bytes(&H0)) Else oSentTags.WriteTAG(eTag2Tag(eTag.ReceiptDataInResponse), GeneralConvert.Byte2Bytes(&H4))

									Else

										oSentTags.WriteTAG(eTag2Tag(eTag.TransactionType), GeneralConvert.Byte2Bytes(&HC))
										If Setting.CompactReceipt = True Then oSentTags.WriteTAG(eTag2Tag(eTag.ReceiptDataInResponse), GeneralConvert.Byte2Bytes(&H0)) Else oSentTags.WriteTAG(eTag2Tag(eTag.ReceiptDataInResponse), GeneralConvert.Byte2Bytes(&H4))

									End If

									' Encoded once before the loop, so each retry resends the same
									' tags.
									oSentTags.MessageGet(arrBytes)
									'
									'  Send the command to the terminal
									'
									Do
										If oMessage.GetAttributeValue("PosData", "TransactionCode") = 0 Then
											Log.Write("SENT TAGS LOYALTY AND CASH" & vbCrLf & oSentTags.DebugMessage)
										Else
											Log.Write("SENT TAGS REFUND LOYALTY AND CASH" & vbCrLf & oSentTags.DebugMessage)
										End If

										If Not SendReceiveCommand(MakeCommand(arrBytes, Setting.PaymentCmd), oMan) Then
											' There was a fatal error in sending command
											Return ReturnFromError(eMessages.CommandFailed, oResp)
										Else
											' A non-zero reply status ends the transaction with
											' TerminalStatusFailed.
											If Not oMan.Status = 0 Then
												' Terminal response is error
												Dim Status As MTMSStatus = oMan.Status
												Log.Write("Terminal response status= " & oMan.Status.ToString & ": " & Status.ToString)

												Return ReturnFromError(eMessages.TerminalStatusFailed, oResp)
											Else

												oReceivedTags.MessagePut(oMan.Data)
												Log.Write("RECEIVED TAGS LOYALTY" & vbCrLf & oReceivedTags.DebugMessage)

												' In cash mode ReadReceivedTagsBonus returns True
												' unless it throws.
												If ReadReceivedTagsBonus(oResp, False, True) Then
													oStats.LoyaltyCash += 1
													Log.Write("ACCEPTED LOYALTYCARD: " & LoyaltyCards(2, 0))

													Exit Do

												Else
													Log.Write("FAILED TO ACCEPT LOYALTYCARD: " & LoyaltyCards(2, 0))
												End If
											End If
										End If

										'  Ask whether to try again

									Loop While GetConfirm(GetTextByEnum(ECRInterface.eMessages.LoyaltyRegFailedMsg))

									' Exit Select skips the normal payment and returns the
									' response built so far.
									ReceiptClose(False)

									Exit Select

								End If

							End If

						ElseIf iWaitDialogSelectionState = 3 Then

							Log.Write("Timeout in Loyalty/Card payment Select")
							' No terminal reply exists yet, since ClearTransactionData emptied the
							' tags. TransactionStatus reads -1, and the response becomes
							' NotApproved with the Interrupted text.
							ReadReceivedTags(oResp, bSignature, bCheckCardHolder, True)
							ReceiptClose(False)

							Exit Select

						ElseIf iWaitDialogSelectionState = 0 Then

							' Exits without a payment; oResp holds only what MessagePut created.
							Log.Write("Error in Loyalty/Card payment Select")

							ReceiptClose(False)

							Exit Select

						End If

					End If

					' Send the transaction command
					'
					oSentTags.MessageGet(arrBytes)
					' Normal payment, which also covers a card payment chosen in the bonus
					' question.
					Log.Write("SENT TAGS " & sTransactionTypeName & vbCrLf & oSentTags.DebugMessage)

					If Not SendReceiveCommand(MakeCommand(arrBytes, Setting.PaymentCmd), oMan) Then
						Return ReturnFromError(eMessages.CommandFailed, oResp)
					Else
						Log.Write("Payment command sent to terminal.")

						If Not oMan.Status = 0 Then
							'Terminal response is error
							Dim Status As MTMSStatus = oMan.Status
							Log.Write("Terminal response status= " & oMan.Status.ToString & ": " & Status.ToString)

							Return ReturnFromError(eMessages.TerminalStatusFailed, oResp)
						Else

							oReceivedTags.MessagePut(oMan.Data)
							Log.Write("RECEIVED TAGS " & sTransactionTypeName & vbCrLf & oReceivedTags.DebugMessage)

							' Fills the response and the signature and identity flags from the
							' reply.
							ReadReceivedTags(oResp, bSignature, bCheckCardHolder, False)

							If Setting.CheckSignAndIdMsg Then

								' When both flags are set, one combined message is shown;
								' otherwise the single matching one.
								If bSignature And bCheckCardHolder = True Then
									SetDisplayTextAndWait(GetTextByEnum(ECRInterface.eMessages.SignatureCheckMsg) & vbCrLf & GetTextByEnum(ECRInterface.eMessages.IdentityCheckMsg))
								ElseIf bSignature Then

									SetDisplayTextAndWait(GetTextByEnum(ECRInterface.eMessages.SignatureCheckMsg))

								ElseIf bCheckCardHolder = True Then
									SetDisplayTextAndWait(GetTextByEnum(ECRInterface.eMessages.IdentityCheckMsg))
								End If


							End If

							' Loyalty bonus registration after the payment

							If bBonusReceived And Not bCancelTransaction And oMessage.GetAttributeValue("PosData", "TransactionCode") = 0 Or bLoyaltyRefund And bBonusReceived And Not bCancelTransaction And oMessage.GetAttributeValue("PosData", "TransactionCode") = 1 Then

								' The condition above groups as (bonus And not cancelled And code
								' 0) Or (refund allowed And bonus And not cancelled And code 1),
								' because And binds tighter than Or. On this line Or evaluates
								' both sides, so the confirmation dialog is shown even when
								' AskLoyaltyConfirm forces the registration.
								If GetConfirmWithTimeout(GetTextByEnum(ECRInterface.eMessages.LoyaltyConfirm), Setting.WaitDialogTimeout) Or Setting.AskLoyaltyConfirm Then

									' Default choice 1, which with a single card means column 0.
									Dim iSelectionState As Int32 = 1

									' With two to four cards the user picks one by its usage name,
									' and the others are removed from the terminal before the
									' registration.
									If LoyaltyCardCounter > 1 Then

										'Add dialog selection
										iSelectionState = GetConfirmMultiple(GetTextByEnum(ECRInterface.eMessages.MultipleLoyalties), LoyaltyCardCounter, LoyaltyCards(2, 0), LoyaltyCards(2, 1), LoyaltyCards(2, 2), LoyaltyCards(2, 3))

										' The GUI request failed or gave no valid choice, so
										' the POS gets only the payment receipts.
										If iSelectionState <= 0 Then
											'Timeout in MultipleLoyalties select
											Log.Write("Timeout in MultipleLoyalties Select")
											' No valid choice: the POS gets only the payment
											' receipts.
											ReadReceivedTagsBonus(oResp, True, False)

											ReceiptClose(False)
											Exit Select
										Else
											'Remove the loyalty cards that were not selected
											For ik As Integer = 1 To LoyaltyCardCounter
												' Each card not chosen is sent with type &HB and its
												' issuer id; ik is 1-based, so its column is ik - 1.
												If ik <> iSelectionState Then

													oSentTags.WriteTAG(eTag2Tag(eTag.IssuerId), GeneralConvert.Byte2Bytes(LoyaltyCards(0, ik - 1)))
													oSentTags.WriteTAG(eTag2Tag(eTag.TransactionType), GeneralConvert.Byte2Bytes(&HB))

													oSentTags.MessageGet(arrBytes)

													Log.Write("SENT TAGS REMOVE LOYALTYPRESWIPE AFTER PAYMENT" & vbCrLf & oSentTags.DebugMessage)

													' Failures from here on return
													' ReturnFromErrorLoyalty, because the payment itself
													' is already approved.
													If Not SendReceiveCommand(MakeCommand(arrBytes, Setting.PaymentCmd), oMan) Then
														'Problems when sending the command
														Return ReturnFromErrorLoyalty(eMessages.CommandFailed, oResp)
													Else

														' A non-zero status converts to True.
														If oMan.Status Then
															'Terminal response is error
															Dim Status As MTMSStatus = oMan.Status
															Log.Write("Terminal response status= " & oMan.Status.ToString & ": " & Status.ToString)
															Return ReturnFromErrorLoyalty(eMessages.TerminalStatusFailed, oResp)
														Else

															oReceivedTags.MessagePut(oMan.Data)
															Log.Write("RECEIVED TAGS REMOVE LOYALTYPRESWIPE BONUS AFTER PAYMENT" & vbCrLf & oReceivedTags.DebugMessage)

															Log.Write("REMOVED LOYALTYCARD: " & LoyaltyCards(1, ik - 1))

														End If

													End If

												End If

											Next ik

										End If

									End If

									' Registration loop: purchases send &HA and refunds &HC with
									' receipt data 3, on top of the tags left from the payment and
									' removal steps. An answer that is not approved asks whether
									' to retry.
									Do
										' Send the loyalty transaction after the payment
										If oMessage.GetAttributeValue("PosData", "TransactionCode") = 0 Then
											oSentTags.WriteTAG(eTag2Tag(eTag.TransactionType), GeneralConvert.Byte2Bytes(&HA))
										Else
											oSentTags.WriteTAG(eTag2Tag(eTag.TransactionType), GeneralConvert.Byte2Bytes(&HC))
										End If

										oSentTags.WriteTAG(eTag2Tag(eTag.ReceiptDataInResponse), GeneralConvert.Byte2Bytes(&H3))
										oSentTags.MessageGet(arrBytes)

										Log.Write("SENT TAGS LOYALTY AFTER PAYMENT" & vbCrLf & oSentTags.DebugMessage)

										If Not SendReceiveCommand(MakeCommand(arrBytes, Setting.PaymentCmd), oMan) Then
											'Problems when sending the command
											Return ReturnFromErrorLoyalty(eMessages.CommandFailed, oResp)
										Else
											If oMan.Status Then
												'Terminal response is error
												Dim Status As MTMSStatus = oMan.Status
												Log.Write("Terminal response status= " & oMan.Status.ToString & ": " & Status.ToString)
												Return ReturnFromErrorLoyalty(eMessages.TerminalStatusFailed, oResp)
											End If

											oReceivedTags.MessagePut(oMan.Data)
											Log.Write("RECEIVED TAGS LOYALTY AFTER PAYMENT" & vbCrLf & oReceivedTags.DebugMessage)

											' True means the loyalty receipts have been appended
											' to the payment receipts in oResp.
											If ReadReceivedTagsBonus(oResp, False, False) Then
												oStats.LoyaltyOK += 1

												Log.Write("ACCEPTED LOYALTYCARD: " & LoyaltyCards(2, iSelectionState - 1))

												Exit Do
											Else
												Log.Write("FAILED TO ACCEPTED LOYALTYCARD: " & LoyaltyCards(2, iSelectionState - 1))
											End If
										End If

										'  Ask whether to try again
									Loop While GetConfirm(GetTextByEnum(ECRInterface.eMessages.LoyaltyRegFailedMsg))

								Else
									' Declined or timed-out confirmation: the POS gets only the
									' payment receipts.
									ReadReceivedTagsBonus(oResp, True, False)

								End If

							End If

							' Closes the terminal receipt after the payment and any loyalty steps.
							ReceiptClose(False)
						End If
					End If

				Case XmlMessage.eCommand.Stop_Request_Response
					' Timeout in seconds as text; the default 10000 ms gives "10".
					oResp.SetAttributeValue("EftData", "Timeout", CStr(Setting.WaitResultTimeout / 1000))
					oResp.AddResponseStatus("0", "OK")

				Case Else
					'Message not supported
					oResp.AddResponseStatus(CStr(eMessages.UnsupportedMessage), GetTextByEnum(eMessages.UnsupportedMessage))

			End Select

			Log.Write(oResp.DebugMessage)
			oResp.MessageGet(sMTMSOut)

			' The XML answer goes back with host status OK; the payment result is carried inside
			' the XML.
			Return New MTMSResponse(MTMSStatus.OK, GeneralConvert.String2Bytes(sMTMSOut))
		Catch
			Log.AppError("Command1_ProcessMessage")
			Return MTMSResponse.Status_FAILED
		Finally
			'
			' Close the GUI, unless it belongs to the holder of the Mux
			'
			If bMuxTaken Then RaiseEvent CommandRedirect(Setting.GuiAppId, ApplicationID, 0, New MTMSCommand(3), RespClose)

			' Release the Mutex
			oMux.ReleaseMutex()
		End Try
	End Function
	''' <summary>
	''' Answers POS messages while the server restarts after installation. A start request gets
	''' MTMSRestart (30), a stop request the usual timeout, and anything else UnsupportedMessage. It
	''' takes no lock and sends nothing to the terminal.
	''' </summary>
	Private Function MTMSRestart_ProcessMessage(ByVal sData As Byte()) As IMTMSResponse
		Try
			Dim oMessage As IXmlMessage = New XmlLite

			' Create xml objects
			If Not oMessage.MessagePut(GeneralConvert.Bytes2String(sData)) Then
				Log.Write("Can not open XML: " & GeneralConvert.Bytes2String(sData))
				Return MTMSResponse.Status_FAILED
			End If
			Log.Write(oMessage.DebugMessage)

			Dim oResp As IXmlMessage = New XmlLite
			oResp.MessagePut(XmlMessage.eDirection.Response, oMessage.Cmd)
			Dim sMTMSOut As String

			Select Case oMessage.Cmd
				Case XmlMessage.eCommand.Start_Request_Response
					' If there is a start request, then say that MTMS server is restarting
					Return ReturnFromError(eMessages.MTMSRestart, oResp)

				Case XmlMessage.eCommand.Stop_Request_Response
					oResp.SetAttributeValue("EftData", "Timeout", Setting.WaitResultTimeout / 1000)
					oResp.AddResponseStatus("0", "OK")

				Case Else
					'Message not supported
					oResp.AddResponseStatus(CStr(eMessages.UnsupportedMessage), GetTextByEnum(eMessages.UnsupportedMessage))

			End Select

			Log.Write(oResp.DebugMessage)
			oResp.MessageGet(sMTMSOut)

			Return New MTMSResponse(MTMSStatus.OK, GeneralConvert.String2Bytes(sMTMSOut))
		Catch
			Log.AppError("MTMSRestart_ProcessMessage")
			Return MTMSResponse.Status_FAILED

		Finally
		End Try
	End Function

	''' <summary>
	''' Chooses and initialises the terminal application on first use, then registers it with the
	''' GUI. If Install.dat exists, its id is used and command 6000 is tried first; the welcome
	''' dialog and command 6001 follow only when 6000 fails. Otherwise the user confirms and picks
	''' one of the INST_ applications (or gets the only one), and the choice is saved to Install.dat
	''' and initialised with 6001. Any failure returns False, and the Finally sends command 3 to the
	''' GUI in every case.
	''' </summary>
	Private Function FirstUseInstallation() As Boolean
		'First use queries
		Dim iInstalledApps As Integer
		Dim iApp As Integer
		Dim iSelected As Integer
		Dim Resp As IMTMSResponse
		Dim sInstallAppId As String
		Dim RespClose As IMTMSResponse
		Dim FirstQuery As Boolean = True

		Try
			If System.IO.File.Exists(Setting.ApplicationFolder & "Install.dat") Then
				'installation file has already been given
				If MTMSTools.FileMisc.FileRead(Setting.ApplicationFolder & "Install.dat", sInstallAppId) Then
					' The file is opened
					Setting.TerminalAppId = CInt(sInstallAppId)

					'Initialising the chosen apps 
					RaiseEvent CommandRedirect(sInstallAppId, ApplicationID, 0, New MTMSCommand(6000), Resp)
					If Not Resp.Status = MTMSStatus.OK Then
						If Setting.GuiAppId = 0 Then
							Log.Write("FirstUseInstallation: No user interface registrered")
							Return False
						Else
							If FirstQuery Then
								'Show the user interface
								RaiseEvent CommandRedirect(Setting.GuiAppId, ApplicationID, 0, New MTMSCommand(1), Resp)
								If Not Resp.Status = MTMSStatus.OK Then
									Log.Write("Failed to show user interface")
									Return False
								End If

								If Not GetConfirm(GetTextByEnum(eMessages.InstallWelcome)) Then
									Return False
								End If

								FirstQuery = False
							End If

							RaiseEvent CommandRedirect(Setting.TerminalAppId, ApplicationID, 0, New MTMSCommand(6001), Resp)

							If Not Resp.Status = MTMSStatus.OK Then
								Log.Write("FirstUseInstallation: Installation for application " & InstalledApps(iSelected) & "failed")
								Return False
							End If
						End If

					End If

				End If

			Else
				'
				' Setup file has NOT already been given, starting an asking dialog
				'
				'First find the available user interfaces.
				If Setting.GuiAppId = 0 Then
					Log.Write("FirstUseInstallation: No user interface registrered")
					Return False
				Else
					If FirstQuery Then
						'Show the user interface
						RaiseEvent CommandRedirect(Setting.GuiAppId, ApplicationID, 0, New MTMSCommand(1), Resp)
						If Not Resp.Status = MTMSStatus.OK Then
							Log.Write("Failed to show user interface")
							Return False
						End If

						If Not GetConfirm(GetTextByEnum(eMessages.InstallWelcome)) Then
							Return False
						End If

						FirstQuery = False
					End If

					' ReDim with Count as the upper bound leaves one spare slot. With no INST_
					' settings, arrInstallApps is Nothing, this line throws, and the Catch returns
					' False.
					ReDim InstalledApps(arrInstallApps.Count)
					For Each iApp In arrInstallApps
						InstalledApps(iInstalledApps) = iApp
						iInstalledApps += 1
					Next

					' The choice labels "1" to "4" match the numbers in sInstalledAppsName.
					If arrInstallApps.Count > 1 Then
						'If We have multiple available applications
						'Creating an dialog for choosing application
						iSelected = GetConfirmMultiple(GetTextByEnum(eMessages.SelectTerminalApp) & vbNewLine & sInstalledAppsName & vbNewLine, arrInstallApps.Count, "1", "2", "3", "4")

						' Dialog ids are 1-based. A failed (-1) or invalid (0) choice gives a
						' negative index, the array access throws, and installation returns False.
						iSelected -= 1
						Setting.TerminalAppId = InstalledApps(iSelected)

					Else
						'If only 1 app is available
						iSelected = 0 'Only one possible choice
						Setting.TerminalAppId = InstalledApps(iSelected)
					End If

					' Saved before initialisation, so a failed 6001 still leaves the choice, and
					' the next attempt takes the Install.dat branch.
					MTMSTools.FileMisc.FileWrite(Setting.ApplicationFolder & "Install.dat", CStr(Setting.TerminalAppId))

					'Initialising the chosen apps 
					RaiseEvent CommandRedirect(InstalledApps(iSelected), ApplicationID, 0, New MTMSCommand(6001), Resp)

					If Not Resp.Status = MTMSStatus.OK Then
						Log.Write("FirstUseInstallation: Installation for application " & InstalledApps(iSelected) & "failed")
						Return False
					End If

				End If

			End If
			'
			' Register the terminal application id to the GUI
			'
			Dim oCmd As New MTMSCommand(6003)

			' The GUI receives the terminal id as decimal text.
			oCmd.Data = GeneralConvert.String2Bytes(CStr(Setting.TerminalAppId))
			RaiseEvent CommandRedirect(Setting.GuiAppId, ApplicationID, 0, oCmd, Resp)

			If Not Resp.Status = MTMSStatus.OK Then
				Log.Write("FirstUseInstallation: GUI:s terminal registration failed")
				Return False
			End If

			Log.Write("FirstUseInstallation: Installation OK")
			Return True

		Catch
			Log.AppError("FirstUseInstallation")
			Return False

		Finally
			RaiseEvent CommandRedirect(Setting.GuiAppId, ApplicationID, 0, New MTMSCommand(3), RespClose)
		End Try
	End Function

	Private Function Command_RequestParamsFromTMS() As IMTMSResponse
		' Request application parameters from TMS system
		Try

			If GetParamsFromTMS() Then
				Return MTMSResponse.Status_OK
			Else
				Return MTMSResponse.Status_FAILED
			End If

		Catch
			Log.AppError("Command_RequestParamsFromTMS")
			Return MTMSResponse.Status_FAILED
		End Try
	End Function

	''' <summary>
	''' Only this application's own id, sent as exactly four bytes, gets the list, which holds the
	''' language file name.
	''' </summary>
	Private Function Command_QueryParameterFileList(ByVal sData As Byte()) As IMTMSResponse
		Dim oBytes As MTMSTools.ByteArray
		Dim iApp As Int32

		Try

			' Target application ID
			If sData Is Nothing OrElse Not sData.Length = 4 Then Return MTMSResponse.Status_InvalidParameter
			iApp = GeneralConvert.Bytes2Int(sData)

			oBytes = New ByteArray()

			Log.Debug("QueryParameterFileList")

			If iApp = Setting.ApplicationID Then
				oBytes.AppendVar(Setting.LanguageXML)
			Else : Return MTMSResponse.Status_NotAvailable
			End If

			Return New MTMSResponse(MTMSStatus.OK, oBytes.ArrayGet)

		Catch
			Log.AppError("Command_QueryParameterFilelist")
			Return MTMSResponse.Status_FAILED
		End Try
	End Function

	''' <summary>
	''' The data holds the application id, then the name and the content as variable-length values,
	''' read in order from iOffset.
	''' </summary>
	Private Function Command_WriteParameterFile(ByVal sData As Byte()) As IMTMSResponse
		' Write parameter file to application.
		' If return value is True, write operation is OK.
		Dim iApp As Integer
		Dim iOffset As Integer
		Dim sName As String
		Dim sValue As Byte()

		Try

			Dim oBytes As New ByteArray(sData)
			iApp = oBytes.ValueInt(iOffset, True)
			sName = oBytes.ValueVarString(iOffset, True)
			sValue = oBytes.ValueVarBytes(iOffset, True)

			Log.Debug("WriteParameterFile: " & sName)

			If iApp = ApplicationID Then
				Select Case sName
					Case Setting.LanguageXML

						' Messages for language
						Dim arrNewMessages As MTMSTools.SafeCollection

						' The texts are loaded before anything changes, so invalid XML keeps both
						' the old texts and the old file.
						arrNewMessages = LoadMessages(GeneralConvert.Bytes2String(sValue))

						If arrNewMessages Is Nothing Then
							' Failed to load messages
							oStats.LoadMessagesFailed += 1
							Return MTMSResponse.Status_FAILED
						Else
							' The new texts are in use before the file is written, so a write
							' failure answers FAILED while the new texts stay active.
							arrMessages = arrNewMessages

							If Not MTMSTools.FileMisc.FileWrite(Setting.ApplicationFolder & Setting.LanguageXML, sValue) Then
								Return MTMSResponse.Status_FAILED
							Else
								Return MTMSResponse.Status_OK
							End If

						End If

					Case Else
						Return MTMSResponse.Status_InvalidParameter
				End Select

			Else
				Return MTMSResponse.Status_NotAvailable
			End If

		Catch
			Log.AppError("Command_WriteParameterFile")
			Return MTMSResponse.Status_FAILED
		End Try
	End Function

	''' <summary>
	''' Accepts without any checks.
	''' </summary>
	Private Function Command_AllowParameterUpdate() As IMTMSResponse
		' Allow running application NEW parameter file to replace old one

		Try
			Log.Debug("AllowParameterUpdate")

			Return MTMSResponse.Status_OK

		Catch
			Log.AppError("Command_AllowParameterUpdate")
			Return MTMSResponse.Status_FAILED
		End Try
	End Function
	Private Function Command_AllowProgramUpdate() As IMTMSResponse
		' Allow the program file of the running application to be replaced

		Try
			Log.Debug("AllowProgramUpdate")

			Return MTMSResponse.Status_OK

		Catch
			Log.AppError("Command_AllowProgramUpdate")
			Return MTMSResponse.Status_FAILED
		End Try
	End Function
	Private Function Command_BeginProgramUpdate() As IMTMSResponse
		' Terminated running application. Actual update program will replace
		' program files. After updates are all done, applications are reloaded

		Try
			Log.Debug("BeginProgramUpdate")
			Return MTMSResponse.Status_OK

		Catch
			Log.AppError("Command_BeginProgramUpdate")
			Return MTMSResponse.Status_FAILED
		End Try
	End Function
	Private Function Command_QueryClients() As IMTMSResponse
		' Query client list. This is needed only in dynamic
		' client environment, where new clients can be added
		' after MTMSServer start time

		Try
			Log.Debug("QueryClients")

			Return MTMSResponse.Status_NotAvailable

		Catch
			Log.AppError("Command_QueryClients")
			Return MTMSResponse.Status_FAILED
		End Try
	End Function

	''' <summary>
	''' The display helpers send command 1004 with a DialogMessage text to the GUI; failures are
	''' only logged, and the caller goes on.
	''' </summary>
	Private Sub SetDisplayText(ByVal sDisplayText As String)
		' Shows sDisplayText in the GUI and returns immediately
		Dim oCmd As MTMSCommand
		Dim Resp As IMTMSResponse
		Dim sData As String

		Try
			sData = DialogMessage.DialogText(sDisplayText, Setting.MTMSID)
			oCmd = New MTMSCommand(1004)
			oCmd.Data = GeneralConvert.String2Bytes(sData)
			RaiseEvent CommandRedirect(Setting.GuiAppId, Setting.ApplicationID, 0, oCmd, Resp)

			If Not Resp.Status = MTMSStatus.OK Then
				Log.Write("SetDisplayText: User request failed")
			End If
		Catch
			Log.AppError("SetDisplayText")
		End Try

	End Sub
	Private Sub SetDisplayTextAndWait(ByVal sDisplayText As String)
		' Shows sDisplayText in the GUI without timeout
		Dim oCmd As MTMSCommand
		Dim Resp As IMTMSResponse
		Dim sData As String

		Try
			sData = DialogMessage.DialogTextAndNoTimeout(sDisplayText, Setting.MTMSID)
			oCmd = New MTMSCommand(1004)
			oCmd.Data = GeneralConvert.String2Bytes(sData)
			RaiseEvent CommandRedirect(Setting.GuiAppId, Setting.ApplicationID, 0, oCmd, Resp)

			If Not Resp.Status = MTMSStatus.OK Then
				Log.Write("SetDisplayTextAndWait: User request failed")
			End If
		Catch
			Log.AppError("SetDisplayTextAndWait")
		End Try
	End Sub
	Private Sub SetDisplayTextAndWaitTimeout(ByVal sDisplayText As String, ByVal sTimeOut As String)
		' Shows sDisplayText in the GUI with the given timeout
		Dim oCmd As MTMSCommand
		Dim Resp As IMTMSResponse
		Dim sData As String

		Try
			sData = DialogMessage.DialogTextAndTimeout(sDisplayText, sTimeOut, Setting.MTMSID)
			oCmd = New MTMSCommand(1004)
			oCmd.Data = GeneralConvert.String2Bytes(sData)
			RaiseEvent CommandRedirect(Setting.GuiAppId, Setting.ApplicationID, 0, oCmd, Resp)

			If Not Resp.Status = MTMSStatus.OK Then
				Log.Write("SetDisplayTextAndWaitTimeout: User request failed")
			End If
		Catch
			Log.AppError("SetDisplayTextAndWaitTimeout")
		End Try
	End Sub

	''' <summary>
	''' Yes/no dialog through command 1002. Only selection 1 (Yes) returns True; a GUI failure, an
	''' invalid id or No all return False.
	''' </summary>
	Private Function GetConfirm(ByVal sDisplayText As String) As Boolean
		Dim oCmd As MTMSCommand
		Dim Resp As IMTMSResponse

		Try
			Dim sData As String
			Dim Id As Int32

			sData = DialogMessage.DialogSelectList_YesNo(sDisplayText, Setting.MTMSID, 1, GetTextByEnum(eMessages.Yes), 2, GetTextByEnum(eMessages.No))
			oCmd = New MTMSCommand(1002)
			oCmd.Data = GeneralConvert.String2Bytes(sData)
			RaiseEvent CommandRedirect(Setting.GuiAppId, Setting.ApplicationID, 0, oCmd, Resp)

			If Not Resp.Status = MTMSStatus.OK Then
				Log.Write("GetConfirm: User request failed")
				Return False
			End If

			Id = DialogMessage.ReadSelectionId(Resp.Data)

			If Id = 0 Then
				Log.Write("GetConfirm: Not valid selection id")
				Return False
			ElseIf Id <> 1 Then
				Log.Write("GetConfirm: User declined")
				Return False
			End If

			Return True

		Catch
			Log.AppError("GetConfirm")
			Return False
		End Try
	End Function
	''' <summary>
	''' Same as GetConfirm with a timeout; callers pass the millisecond setting, which becomes text
	''' here.
	''' </summary>
	Private Function GetConfirmWithTimeout(ByVal sDisplayText As String, ByVal sTimeOut As String) As Boolean
		Dim oCmd As MTMSCommand
		Dim Resp As IMTMSResponse

		Try
			Dim sData As String
			Dim Id As Int32

			sData = DialogMessage.DialogSelectList_YesNoTimeout(sDisplayText, sTimeOut, Setting.MTMSID, 1, GetTextByEnum(eMessages.Yes), 2, GetTextByEnum(eMessages.No))
			oCmd = New MTMSCommand(1002)
			oCmd.Data = GeneralConvert.String2Bytes(sData)
			RaiseEvent CommandRedirect(Setting.GuiAppId, Setting.ApplicationID, 0, oCmd, Resp)

			If Not Resp.Status = MTMSStatus.OK Then
				Log.Write("GetConfirm: User request failed")
				Return False
			End If

			Id = DialogMessage.ReadSelectionId(Resp.Data)

			If Id = 0 Then
				Log.Write("GetConfirmWithTimeout: Not valid selection id")
				Return False
			ElseIf Id <> 1 Then
				Log.Write("GetConfirmWithTimeout: User declined")
				Return False
			End If

			Return True

		Catch
			Log.AppError("GetConfirmWithTimeout")
			Return False
		End Try
	End Function
	''' <summary>
	''' Returns 3 when the GUI request fails, which Command1_ProcessMessage handles on its
	''' select-timeout path. Any id other than 0 and 1 returns 2.
	''' </summary>
	Private Function GetConfirmInt(ByVal sDisplayText As String) As Int32
		Dim oCmd As MTMSCommand
		Dim Resp As IMTMSResponse

		Try
			Dim sData As String
			Dim Id As Int32

			sData = DialogMessage.DialogSelectList_YesNo(sDisplayText, Setting.MTMSID, 1, GetTextByEnum(eMessages.LoyaltyAndCard), 2, GetTextByEnum(eMessages.LoyaltyAndCash))
			oCmd = New MTMSCommand(1002)
			oCmd.Data = GeneralConvert.String2Bytes(sData)
			RaiseEvent CommandRedirect(Setting.GuiAppId, Setting.ApplicationID, 0, oCmd, Resp)

			If Not Resp.Status = MTMSStatus.OK Then
				Log.Write("GetConfirmInt: User request failed")
				Return 3
			End If

			Id = DialogMessage.ReadSelectionId(Resp.Data)

			If Id = 0 Then
				Log.Write("GetConfirmInt: Not valid selection id")
				Return 0
			ElseIf Id = 1 Then
				Log.Write("GetConfirmInt: LoyaltyAndCard")
				Return 1
			Else
				Return 2
			End If

		Catch
			Log.AppError("GetConfirmInt")
			Return 0
		End Try
	End Function
	''' <summary>
	''' Returns the selected id as it is, -1 when the GUI request fails, and 0 when no valid id came
	''' back. iChoices tells how many of s1 to s4 are offered.
	''' </summary>
	Private Function GetConfirmMultiple(ByVal sDisplayText As String, ByVal iChoices As Integer, Optional ByVal s1 As String = "", Optional ByVal s2 As String = "", Optional ByVal s3 As String = "", Optional ByVal s4 As String = "") As Int32
		Dim oCmd As MTMSCommand
		Dim Resp As IMTMSResponse

		Try
			Dim sData As String
			Dim Id As Int32

			sData = DialogMessage.DialogSelectList_MultipleChoises(sDisplayText, Setting.MTMSID, 1, s1, 2, s2, 3, s3, 4, s4, iChoices)
			oCmd = New MTMSCommand(1002)
			oCmd.Data = GeneralConvert.String2Bytes(sData)
			RaiseEvent CommandRedirect(Setting.GuiAppId, Setting.ApplicationID, 0, oCmd, Resp)

			If Not Resp.Status = MTMSStatus.OK Then
				Log.Write("GetConfirmMultiple: User request failed")
				Return -1
			End If

			Id = DialogMessage.ReadSelectionId(Resp.Data)

			If Id = 0 Then
				Log.Write("GetConfirmMultiple: Not valid selection id")
				Return 0
			Else : Return Id
			End If

		Catch
			Log.AppError("GetConfirmMultiple")
			Return 0
		End Try
	End Function

	''' <summary>
	''' Sends command 5 to application 2 with this application's id, 5000 and 1 appended in that
	''' order.
	''' </summary>
	Private Function RegisterMTMSUpdate() As Boolean
		Dim oCmd As ByteArray
		Dim Resp As IMTMSResponse

		Try

			oCmd = New ByteArray()

			'Add applicationid for replied application
			oCmd.Append(Setting.ApplicationID)
			oCmd.Append(5000)
			oCmd.Append(1)


			RaiseEvent CommandRedirect(2, ApplicationID, 0, New MTMSCommand(5, oCmd.ArrayGet), Resp)

			If Not Resp.Status = MTMSStatus.OK Then
				Log.Write("MTMS update registration failed")
				Return False
			Else
				Return True
			End If
		Catch
			Log.AppError("RegisterMTMSUpdate")
			Return False
		End Try
	End Function
	''' <summary>
	''' On first run, creates the folder and copies the default 20900_Language.xml into it; an
	''' existing folder is never refilled. It then loads the language file, and if loading fails,
	''' arrMessages becomes Nothing and RequestJobs asks TMS for parameters.
	''' </summary>
	Private Function CheckFiles() As Boolean
		'If the application folder does not exist, then it must be created and the language file copied.
		Try
			If Not System.IO.Directory.Exists(Setting.ApplicationFolder) Then
				System.IO.Directory.CreateDirectory(Setting.ApplicationFolder)
				If System.IO.File.Exists(AppDomain.CurrentDomain.BaseDirectory & "20900_Language.xml") Then
					System.IO.File.Copy(AppDomain.CurrentDomain.BaseDirectory & "20900_Language.xml", Setting.ApplicationFolder & "Language.xml")
				End If
			End If

			If System.IO.File.Exists(Setting.ApplicationFolder & "Language.xml") Then
				'If language file exists and reading the file.
				arrMessages = LoadMessages(MTMSTools.FileMisc.FileRead(Setting.ApplicationFolder & "Language.xml"))
			End If

			If arrMessages Is Nothing Then
				oStats.LoadMessagesFailed += 1
			End If

			Return True

		Catch
			Log.AppError("CheckFiles")
			Return False
		End Try
	End Function

	''' <summary>
	''' Parses the language XML: a Messages root with message children that carry Language, Id and
	''' Value attributes, keeping only entries for Setting.Language. It returns Nothing for invalid
	''' XML, a missing root, a missing ApplicationVersion attribute (through the Catch) or no
	''' matching messages.
	''' </summary>
	Private Function LoadMessages(ByVal sXML As String) As MTMSTools.SafeCollection
		Dim xmlDoc As XmlDocument
		Dim arrNewMessages As MTMSTools.SafeCollection
		Dim oNode As XmlNode
		Dim oMessage As Message
		Try
			Try
				xmlDoc = New XmlDocument
				xmlDoc.LoadXml(sXML)
			Catch
				Log.Write("Failed to load messages")
				Return Nothing
			End Try

			arrNewMessages = New MTMSTools.SafeCollection

			'Reading messages from xml file.
			oNode = xmlDoc.Item("Messages")

			If oNode Is Nothing Then
				Log.Write("LoadMessages: Messages not found")
				Return Nothing
			Else

				' A version mismatch is only logged; an assembly at version 2.1 expects "210".
				If oNode.Attributes("ApplicationVersion").Value <> GetAssemplyVersion() Then
					Log.Write("Differerence in parameter and assembly version.")
				End If

				' oNode is reused as the loop variable; the child list is taken from the root
				' once, before the loop starts.
				For Each oNode In oNode.ChildNodes
					Select Case LCase(oNode.Name)
						Case "#comment"
						Case "message"
							oMessage = New Message
							If oNode.Attributes("Language").Value = Setting.Language Then 'selected language is used. MessageID:s may differ between languages.
								oMessage.ID = CType(oNode.Attributes("Id").Value, Int32)
								oMessage.Value = oNode.Attributes("Value").Value
								arrNewMessages.Add(oMessage)
							End If

						Case Else
							Log.Write("LoadScript: Unknown node " & oNode.Name)
					End Select
				Next

				If arrNewMessages.Count > 0 Then
					Log.Write("Language file loaded OK")
					Return arrNewMessages
				Else
					Log.Write("No messages in language xml")
					Return Nothing
				End If

			End If

		Catch
			Log.AppError("LoadMessages")
			Return Nothing
		End Try
	End Function
	''' <summary>
	''' Only with UseExtensions; otherwise returns OK without contacting the terminal. An open
	''' receipt is closed first. The data is tag 9F9931 (ReceiptReference), length 4, then the
	''' receipt id.
	''' </summary>
	Private Function ReceiptOpen(ByVal iReceipt As Int32) As MTMSStatus
		Dim bRc As Boolean
		Dim sData As Byte()
		Dim oResp As Velvero.MTMSTools.ManCommand

		If Setting.UseExtensions Then

			If bReceiptOpen Then ReceiptClose(False)

			Log.Debug("Receipt Open function started. Trying to open receipt: " & iReceipt)

			sData = New Byte() {&H9F, &H99, &H31, &H4, 0, 0, 0, 0}
			Array.Copy(GeneralConvert.Int2Bytes(iReceipt), 0, sData, 4, 4)
			' Command 251 opens the receipt. A send failure gives PosOpenFailed, and a non-zero
			' reply is returned as the status, such as AlreadyExists, which the caller answers
			' with a forced close.
			bRc = SendReceiveCommand(MakeCommand(sData, 251), oResp)

			If Not bRc Then
				'Problems when opening receipt
				Return MTMSStatus.PosOpenFailed
			End If

			If Not oResp.Status = 0 Then
				'Problems when opening receipt
				Log.Write("Receipt open status: " & oResp.Status.ToString)
				Return oResp.Status
			End If

			System.Threading.Thread.Sleep(Setting.CommandDelay)

			Log.Write("Receipt Opened " & iReceipt)

			bReceiptOpen = True

		End If

		Return MTMSStatus.OK
	End Function

	''' <summary>
	''' With extensions, sends command 252. bForced sends even when no receipt is recorded as open,
	''' which Command1_ProcessMessage uses after AlreadyExists. bReceiptOpen stays True when the
	''' close fails. Without extensions, returns True.
	''' </summary>
	Private Function ReceiptClose(ByVal bForced As Boolean) As Boolean

		Dim bRc As Boolean
		Dim oResp As ManCommand

		If Setting.UseExtensions Then

			If Not bReceiptOpen AndAlso Not bForced Then Return True

			Log.Debug("Receipt Close function started")

			bRc = SendReceiveCommand(MakeCommand(Nothing, 252), oResp)

			If Not bRc Then
				'Problems when sending close receipt command
				Return False
			End If

			If Not oResp.Status = 0 Then
				'Problems when closing receipt
				Log.Write("Receipt close status: " & oResp.Status.ToString)
				Return False
			Else
				Log.Write("Receipt Closed")
				bReceiptOpen = False
			End If

		End If

		Return True

	End Function
	''' <summary>
	''' Sends command 250 with extensions; without them, it only logs and returns True.
	''' </summary>
	Private Function CancelTransaction() As Boolean

		Dim bRc As Boolean
		Dim oResp As ManCommand

		Try

			If Setting.UseExtensions Then

				Log.Debug("Cancel Transaction function started")

				bRc = SendReceiveCommand(MakeCommand(Nothing, 250), oResp)

				If Not bRc Then
					'Problems when sending abort command
					Return False
				End If

				If Not oResp.Status = 0 Then
					'Problems during the Abort command
					Log.Write("Cancel Transaction status: " & oResp.Status.ToString)
					Return False
				End If

			End If

			Log.Write("Abort command status OK")

			Return True

		Catch
			Log.AppError("CancelTransaction")
			Return False
		End Try
	End Function


	''' <summary>
	''' Sends command 255 with extensions, otherwise returns True.
	''' </summary>
	Private Function OpenMagstripe() As Boolean

		Dim bRc As Boolean
		Dim oResp As ManCommand

		Try

			If Setting.UseExtensions Then

				Log.Debug("OpenMagstripe")

				bRc = SendReceiveCommand(MakeCommand(Nothing, 255), oResp)

				If Not bRc Then
					'Problems when sending OpenMagstripe command
					Return False
				End If

				If Not oResp.Status = 0 Then
					'Problems when OpenMagstripe
					Log.Write("OpenMagstripe status: " & oResp.Status.ToString)
					Return False
				End If

			End If

			Return True

		Catch
			Log.AppError("OpenMagstripe")
			Return False
		End Try
	End Function

	''' <summary>
	''' Stores a loyalty card from BonusRq/Data. A card whose issuer is already stored replaces that
	''' column, and a new issuer goes to the next free column. Example: with issuers 10 and 20
	''' stored (counter 2), a second card of issuer 10 updates column 0, and the counter stays 2.
	''' </summary>
	Private Function InsertLoyaltyCards(ByVal sData As Byte()) As Boolean
		Dim XmlDoc As XmlDocument

		Try
			Dim FirstLoyalty As Boolean = False

			' After a load failure the document stays empty, so BonusRq is not found and False is
			' returned.
			Try
				XmlDoc = New XmlDocument
				XmlDoc.LoadXml(GeneralConvert.Bytes2String(sData))
			Catch
				Log.Write("Failed to load InsertLoyalty Cards message")
			End Try

			Dim oNode As XmlNode

			'Reading loyalty cards to LoyaltyCards matrix
			oNode = XmlDoc.Item("BonusRq")
			If Not oNode Is Nothing Then oNode = oNode.Item("Data")
			If oNode Is Nothing Then
				Log.Write("InsertLoyaltyCards BonusRq/Data node not found")
				Return False
			End If

			Dim i As Integer
			' Checks the stored columns plus the next free one, up to index 3.
			For i = 0 To Math.Min(LoyaltyCardCounter, 3)
				If LoyaltyCards(0, i) = oNode.Attributes("IssuerId").Value Then
					LoyaltyCards(0, i) = oNode.Attributes("IssuerId").Value
					LoyaltyCards(1, i) = oNode.Attributes("BAN").Value
					LoyaltyCards(2, i) = oNode.Attributes("UsageName").Value
					Log.Debug("Find Loalty Card:  " & LoyaltyCards(1, i) & " " & LoyaltyCards(2, i))
					FirstLoyalty = True
					Exit For
				End If
			Next

			' After a fourth card the counter stays at 4, and a fifth new issuer overwrites
			' column 3.
			If Not FirstLoyalty Then
				If LoyaltyCardCounter = 4 Then LoyaltyCardCounter = 3
				LoyaltyCards(0, LoyaltyCardCounter) = oNode.Attributes("IssuerId").Value
				LoyaltyCards(1, LoyaltyCardCounter) = oNode.Attributes("BAN").Value
				LoyaltyCards(2, LoyaltyCardCounter) = oNode.Attributes("UsageName").Value
				Log.Debug("LoyaltyCardCounter: " & LoyaltyCardCounter)
				Log.Debug(LoyaltyCards(0, LoyaltyCardCounter) & " " & LoyaltyCards(1, LoyaltyCardCounter) & " " & LoyaltyCards(2, LoyaltyCardCounter))
				LoyaltyCardCounter += 1
			End If
			Return True
		Catch
			Log.AppError("InsertLoyaltyCards")
			Return False
		End Try
	End Function
	''' <summary>
	''' Sends the end-of-day request (type &amp;H6, receipt data 1, cashier number) under oMux and
	''' logs the report when TransactionStatus is 0. The tags are cleared before and after, so no
	''' transaction data survives it.
	''' </summary>
	Private Function DoEndOfDay() As Boolean
		Dim oCmd As MTMSTools.BER_TLV
		Dim bytes As Byte()
		Dim oResp As ManCommand
		Dim iTransactionStatus As Int32

		' Waits like a transaction; if the terminal stays busy, it returns False without sending.
		If Not oMux.WaitOne(Setting.WaitMutexTimeout) Then
			Log.Write("DoEndOfDay:WaitMutexTimeout")
			Return False
		End If

		Try
			ClearTransactionData()
			oCmd = New MTMSTools.BER_TLV()
			oCmd.WriteTAG(eTag2Tag(eTag.TransactionType), GeneralConvert.Byte2Bytes(&H6))
			oCmd.WriteTAG(eTag2Tag(eTag.ReceiptDataInResponse), GeneralConvert.Byte2Bytes(&H1))
			oCmd.WriteTAG(eTag2Tag(eTag.CashierID), GeneralConvert.Int2Bytes(Setting.CashierNro))
			oCmd.MessageGet(bytes)

			If Setting.DebugMode Then Log.Write("EndOfDay Tags" & vbCrLf & oCmd.DebugMessage)

			If Not SendReceiveCommand(MakeCommand(bytes, Setting.PaymentCmd), oResp) Then
				Log.Write("DoEndOfDay:SendReceiveFailed")
				Return False
			Else
				oReceivedTags.MessagePut(oResp.Data)
				iTransactionStatus = GetReceivedTag_Integer(eTag2Str(eTag.TransactionStatus))

				If iTransactionStatus = 0 Then
					oStats.EndOfDayOK += 1

					'
					' Log the end of day report
					'
					Dim sRet As New Text.StringBuilder
					sRet.Append(AddReceiptText(GetTextByEnum(eMessages.TermInfo), GetReceivedTag_String(eTag2Str(eTag.TerminaID), True) & "-" & MTMSTools.GeneralConvert.PoistaEtuMerkki(GetReceivedTag_String(eTag2Str(eTag.CardAcceptorCode), False), "0"), False) & vbNewLine)

					Dim iPos As Int32 = 0

					' EndOfDayData holds records read one after another: a 32-character name, a
					' session byte, five short counts, a skipped byte, five integer amounts, a
					' status byte, then three skipped bytes.
					Dim oData As New MTMSTools.ByteArray(oReceivedTags.ReadTAG_Bytes(eTag2Str(eTag.EndOfDayData)))

					While iPos < oData.Len
						sRet.Append(oData.ValueString(iPos, 32, True) & vbNewLine)
						sRet.Append(AddReceiptText(GetTextByEnum(eMessages.Session), oData.ValueByte(iPos, True), False) & vbNewLine)
						sRet.Append(AddReceiptText(GetTextByEnum(eMessages.Payments), oData.ValueShort(iPos, True), False) & vbNewLine)
						sRet.Append(AddReceiptText(GetTextByEnum(eMessages.PaymentReversals), oData.ValueShort(iPos, True), False) & vbNewLine)
						sRet.Append(AddReceiptText(GetTextByEnum(eMessages.Refunds), oData.ValueShort(iPos, True), False) & vbNewLine)
						sRet.Append(AddReceiptText(GetTextByEnum(eMessages.RefundCancellations), oData.ValueShort(iPos, True), False) & vbNewLine)
						sRet.Append(AddReceiptText(GetTextByEnum(eMessages.TotalTransactions), oData.ValueShort(iPos, True), False) & vbNewLine)
						iPos += 1
						sRet.Append(AddReceiptText(GetTextByEnum(eMessages.AmountPayments), oData.ValueInt(iPos, True), False) & vbNewLine)
						sRet.Append(AddReceiptText(GetTextByEnum(eMessages.AmountPaymentReversals), oData.ValueInt(iPos, True), False) & vbNewLine)
						sRet.Append(AddReceiptText(GetTextByEnum(eMessages.AmountRefunds), oData.ValueInt(iPos, True), False) & vbNewLine)
						sRet.Append(AddReceiptText(GetTextByEnum(eMessages.AmountRefundCancellations), oData.ValueInt(iPos, True), False) & vbNewLine)
						sRet.Append(AddReceiptText(GetTextByEnum(eMessages.TotalAmountTransactions), oData.ValueInt(iPos, True), False) & vbNewLine)
						sRet.Append(AddReceiptText(GetTextByEnum(eMessages.EndOfDayStatus), oData.ValueByte(iPos, True), False) & vbNewLine)
						iPos += 3
					End While
					Log.Write(sRet.ToString)

				Else
					oStats.EndOfDayFailed += 1
					Log.Write("DoEndOfDay:CloseBatchFailed")
					If Setting.DebugMode = False Then Log.Write(oReceivedTags.DebugMessage)
					Return False
				End If

			End If
			Return True
		Catch
			Log.AppError("DoEndOfDay")
			Return False

		Finally
			ClearTransactionData()
			oMux.ReleaseMutex()
		End Try
	End Function

	''' <summary>
	''' Same pattern as DoEndOfDay with transaction type &amp;H9, and no report is built.
	''' </summary>
	Private Function SendOffLineTransactions() As Boolean
		Dim oCmd As MTMSTools.BER_TLV
		Dim bytes As Byte()
		Dim oResp As ManCommand

		If Not oMux.WaitOne(Setting.WaitMutexTimeout) Then
			Log.Write("SendOffLineTransactions:WaitMutexTimeout")
			Return False
		End If

		Try
			Dim iTransactionStatus As Int32

			oCmd = New MTMSTools.BER_TLV()
			oCmd.WriteTAG(eTag2Tag(eTag.TransactionType), GeneralConvert.Byte2Bytes(&H9))
			oCmd.WriteTAG(eTag2Tag(eTag.ReceiptDataInResponse), GeneralConvert.Byte2Bytes(&H1))
			oCmd.WriteTAG(eTag2Tag(eTag.CashierID), GeneralConvert.Int2Bytes(Setting.CashierNro))
			oCmd.MessageGet(bytes)

			If Setting.DebugMode Then Log.Write("EndOfDay Tags" & vbCrLf & oCmd.DebugMessage)

			If Not SendReceiveCommand(MakeCommand(bytes, Setting.PaymentCmd), oResp) Then
				Log.Write("SendOffLineTransactions:SendReceiveFailed")
				Return False
			Else
				oReceivedTags.MessagePut(oResp.Data)
				iTransactionStatus = GetReceivedTag_Integer(eTag2Str(eTag.TransactionStatus))

				If iTransactionStatus = 0 Then
					Log.Write("Offline transactions send OK")
					If Setting.DebugMode Then Log.Write(oReceivedTags.DebugMessage)

				Else
					Log.Write("SendOffLineTransaction Failed")
					Log.Write(oReceivedTags.DebugMessage)

					Return False
				End If

			End If
			Return True

		Catch
			Log.AppError("SendOffLineTransactions")
			Return False

		Finally
			ClearTransactionData()
			oMux.ReleaseMutex()
		End Try
	End Function

	''' <summary>
	''' Same pattern with transaction type &amp;H8.
	''' </summary>
	Private Function GetBankParameters() As Boolean
		Dim oCmd As MTMSTools.BER_TLV
		Dim bytes As Byte()
		Dim oResp As ManCommand

		If Not oMux.WaitOne(Setting.WaitMutexTimeout) Then
			Log.Write("GetBankParameters:WaitMutexTimeout")
			Return False
		End If

		Try
			Dim iTransactionStatus As Int32

			oCmd = New MTMSTools.BER_TLV()
			oCmd.WriteTAG(eTag2Tag(eTag.TransactionType), GeneralConvert.Byte2Bytes(&H8))
			oCmd.WriteTAG(eTag2Tag(eTag.ReceiptDataInResponse), GeneralConvert.Byte2Bytes(&H1))
			oCmd.WriteTAG(eTag2Tag(eTag.CashierID), GeneralConvert.Int2Bytes(Setting.CashierNro))
			oCmd.MessageGet(bytes)

			If Setting.DebugMode Then Log.Write("GetBankParameters Tags" & vbCrLf & oCmd.DebugMessage)

			If Not SendReceiveCommand(MakeCommand(bytes, Setting.PaymentCmd), oResp) Then
				Log.Write("GetBankParameters:SendReceiveFailed")
				Return False
			Else
				oReceivedTags.MessagePut(oResp.Data)
				iTransactionStatus = GetReceivedTag_Integer(eTag2Str(eTag.TransactionStatus))

				If iTransactionStatus = 0 Then
					Log.Write("GetBankParameters OK")
					If Setting.DebugMode Then Log.Write(oReceivedTags.DebugMessage)

				Else
					Log.Write("GetBankParameters Failed")
					Log.Write(oReceivedTags.DebugMessage)

					Return False
				End If

			End If
			Return True

		Catch
			Log.AppError("GetBankParameters")
			Return False

		Finally
			ClearTransactionData()
			oMux.ReleaseMutex()
		End Try
	End Function

	''' <summary>
	''' Decodes a terminal reply packet. Only Neo and Data packet types are accepted; others give
	''' Nothing, which SendReceiveCommand counts as a failure.
	''' </summary>
	Private Function OpenResponse(ByVal sData As Byte()) As ManCommand

		Try
			Dim oMan As New ManCommand
			oMan.ACUFrame = Setting.ACUFrame
			oMan.PacketSet(sData)
			If oMan.PacketType = ManCommand.ePacketType.Neo_Packet Or oMan.PacketType = ManCommand.ePacketType.Data_Packet Then
				Return oMan
			Else
				Log.Write("Packet type not supported")
				Return Nothing
			End If

		Catch
			Log.AppError("OpenResponse")
			Return Nothing
		End Try
	End Function
	''' <summary>
	''' Sends a packet to the terminal application as command 10 and decodes the reply. True means a
	''' reply was decoded; callers still check its Status, because a terminal error arrives as a
	''' normal reply.
	''' </summary>
	Private Function SendReceiveCommand(ByVal oMan As ManCommand, ByRef oResponse As ManCommand) As Boolean
		Dim Resp As IMTMSResponse

		Try

			If Setting.TerminalAppId = 0 Then
				'No App id to terminal
				Log.Write("Terminal connection not registered")
				Return False
			End If

			RaiseEvent CommandRedirect(Setting.TerminalAppId, ApplicationID, 0, New MTMSCommand(10, oMan.PacketGet), Resp)

			If Setting.DebugMode Then
				Log.Debug("SendCommand status: " & Resp.Status.ToString)
			End If

			If Resp.Status = MTMSStatus.OK Then
				oStats.SendReceiveCommand += 1
				oResponse = OpenResponse(Resp.Data)

				If oResponse Is Nothing Then
					oStats.SendReceiveCommandFailed += 1
				End If

				Return Not oResponse Is Nothing
			Else
				oStats.SendReceiveCommandFailed += 1
				Return False

			End If

		Catch
			Log.AppError("SendCommand")
			Return False
		End Try
	End Function
	''' <summary>
	''' Wraps the data with the payment application type, frame flag and packet type from settings.
	''' Nothing is passed as the data for the bare receipt close, cancel and magstripe commands.
	''' </summary>
	Private Function MakeCommand(ByVal sData As Byte(), ByVal iCmd As Int32) As ManCommand
		Try
			Dim oMandat As ManCommand
			oMandat = New ManCommand
			oMandat.ACUFrame = Setting.ACUFrame
			oMandat.ApplicationType = Setting.PaymentAppId
			oMandat.Command = iCmd
			oMandat.Data = sData
			oMandat.PacketType = Setting.PacketType
			Return oMandat

		Catch
			Log.AppError("MakeCommand")
			Return Nothing
		End Try

	End Function

	''' <summary>
	''' Answers the POS with an error status and text, a locally built customer receipt showing the
	''' error, and host status OK, then closes any open terminal receipt. MutexNotReleased skips the
	''' receipt and the close, and sets RetryStatus 1.
	''' </summary>
	Private Function ReturnFromError(ByVal eMessage As eMessages, ByVal oResp As IXmlMessage) As IMTMSResponse
		' Returns the error to the POS
		Try
			Dim sDescription As String
			Dim sDataOut As String

			oStats.ReturnFromError += 1

			Log.Write("ReturnFromError: " & eMessage.ToString)

			' Set the error to the response xml

			If Setting.UseSpecifiedReturnCodeToPos AndAlso _
			 eMessage <> eMessages.DoubleCheck AndAlso _
			 eMessage <> eMessages.Interrupted AndAlso _
			 eMessage <> eMessages.WaitEventTimeOut Then
				' Example: TerminalStatusFailed (19) goes out as code 28 with the
				' TerminalStatusFailed text, while DoubleCheck, Interrupted and WaitEventTimeOut
				' keep their own codes.
				Dim eMsg As eMessages = eMessages.CommandFailed
				oResp.AddResponseStatus(eMsg, GetTextByEnum(eMessage))
				Log.Write("ErrorCode returned to POS changed to: " & eMsg & " : " & eMsg.ToString)
			Else
				oResp.AddResponseStatus(eMessage, GetTextByEnum(eMessage))
			End If

			' Write the error description to the status text tag for the receipt. A busy
			' terminal's tags belong to the holder of oMux, so that answer has no receipt.
			sDescription = GetTextByEnum(eMessages.Interrupted) & vbNewLine & GetTextByEnum(eMessage)

			If Not eMessage = eMessages.MutexNotReleased Then
				' Overwrites StatusText with the description, which CreateReceipt prints when
				' TransactionStatus is not 0.
				oReceivedTags.WriteTAG(eTag2Str(eTag.StatusText), GeneralConvert.String2Bytes(sDescription))

				oResp.SetAttributeValue("EftData", "CustomerReceipt", CreateReceipt(True))
			End If

			If eMessage = eMessages.MutexNotReleased Then
				oResp.SetAttributeValue("EftData", "RetryStatus", "1")
			End If

			'
			' Build the response
			'
			oResp.MessageGet(sDataOut)
			Log.Write(oResp.DebugMessage)
			'
			' Close the receipt, unless the Mux was not released
			If Not eMessage = eMessages.MutexNotReleased Then
				ReceiptClose(False)
			End If

			Return New MTMSResponse(MTMSStatus.OK, GeneralConvert.String2Bytes(sDataOut))

		Catch
			Log.AppError("ReturnFromError")
			Return MTMSResponse.Status_FAILED
		End Try
	End Function
	''' <summary>
	''' Used when the payment was approved and a loyalty step then failed. The POS gets the stored
	''' payment receipts, not run through HandleReceipt, with status OK, so the sale stands.
	''' </summary>
	Private Function ReturnFromErrorLoyalty(ByVal eMessage As eMessages, ByVal oResp As IXmlMessage) As IMTMSResponse
		' Returns the receipts of the payment to the POS when the loyalty registration failed

		Try
			Dim sDataOut As String

			oStats.ReturnFromErrorLoyalty += 1

			Log.Write("ReturnFromErrorLoyalty: " & eMessage.ToString)

			oReceivedTags.WriteTAG(eTag2Str(eTag.StatusText), GeneralConvert.String2Bytes("OK"))

			oResp.SetAttributeValue("EftData", "ControlReceipt", sCurrentControlReceipt)
			oResp.SetAttributeValue("EftData", "CustomerReceipt", sCurrentCustomerReceipt)


			oResp.AddResponseStatus("0", "OK")

			'
			' Build the response
			'
			oResp.MessageGet(sDataOut)
			Log.Write(oResp.DebugMessage)
			'
			' Close the receipt, unless the Mux was not released
			If Not eMessage = eMessages.MutexNotReleased Then
				ReceiptClose(False)
			End If

			Return New MTMSResponse(MTMSStatus.OK, GeneralConvert.String2Bytes(sDataOut))
		Catch
			Log.AppError("ReturnFromErrorLoyalty")
			Return MTMSResponse.Status_FAILED
		End Try
	End Function

	''' <summary>
	''' Example: "...Version=2.1.0.0..." gives "2.1" plus "0", which becomes "210" once the dot is
	''' removed.
	''' </summary>
	Private Function GetAssemplyVersion() As String
		'Returns the assembly version number without dots

		Try
			Dim sVersio As String
			sVersio = Mid(System.Reflection.Assembly.GetExecutingAssembly.FullName, InStr(System.Reflection.Assembly.GetExecutingAssembly.FullName, "Version=") + 8, 3) & "0"
			Return Replace(sVersio, ".", "")

		Catch
			Log.AppError("GetAssemplyVersion")
			Return ""
		End Try
	End Function

	''' <summary>
	''' Falls back to the enum name, such as "Interrupted", when no texts are loaded or the id is
	''' missing, so dialogs and receipts still get some text.
	''' </summary>
	Private Function GetTextByEnum(ByVal eMsg As eMessages) As String
		'Get the message text by enum
		Dim oMess As Message
		Try
			oMess = GetMessageByID(eMsg)

			If oMess Is Nothing Then
				Return eMsg.ToString
			Else : Return oMess.Value
			End If

		Catch
			Log.AppError("GetTextByEnum")
			Return ""
		End Try
	End Function

	''' <summary>
	''' Linear search through the loaded list; an id the list lacks is logged.
	''' </summary>
	Private Function GetMessageByID(ByVal ID As Int32) As Message
		'Returns the message id from the list
		Try

			If arrMessages Is Nothing Then Return Nothing 'Messages are not loaded

			Dim oMessage As Message
			For Each oMessage In arrMessages
				If ID = oMessage.ID Then Return oMessage
			Next

			Log.Write("Message ID " & ID & " not found.")
			Return Nothing

		Catch
			Log.AppError("GetMessageByID")
			Return Nothing
		End Try

	End Function

	''' <summary>
	''' Chr maps each code through the current system code page.
	''' </summary>
	Private Function ConvertToDos(ByRef sReceiptData As String) As Boolean
		' Converts Scandinavian letters to DOS code page characters

		Try
			sReceiptData = Replace(sReceiptData, "Å", Chr(&H8F))
			sReceiptData = Replace(sReceiptData, "Ä", Chr(&H8E))
			sReceiptData = Replace(sReceiptData, "Ö", Chr(&H99))
			sReceiptData = Replace(sReceiptData, "å", Chr(&H86))
			sReceiptData = Replace(sReceiptData, "ä", Chr(&H84))
			sReceiptData = Replace(sReceiptData, "ö", Chr(&H94))

			Return True
		Catch
			Log.AppError("ConvertToDos")
			Return False
		End Try
	End Function


	''' <summary>
	''' Works on hex text, two digits per character, and drops any character coded 01, 0C, 0E, 0F,
	''' 12, 14 or 1B; only that character goes, not the bytes after it. It runs only when
	''' CompactReceipt is off.
	''' </summary>
	Private Function RemovePrinterControlChars(ByRef sReceiptData As String) As Boolean

		' Goes through the text one byte at a time as hex
		' and skips the printer control codes
		Try

			Dim sStr As String = GeneralConvert.String2Hex(sReceiptData)

			Dim sDataProcessed As String
			Dim sPartData As String

			While Len(sStr) > 0

				sPartData = Left(sStr, 2)

				If sPartData = "01" Then
					sStr = Right(sStr, Len(sStr) - 2)
				ElseIf sPartData = "0C" Then
					sStr = Right(sStr, Len(sStr) - 2)
				ElseIf sPartData = "0E" Then
					sStr = Right(sStr, Len(sStr) - 2)
				ElseIf sPartData = "0F" Then
					sStr = Right(sStr, Len(sStr) - 2)
				ElseIf sPartData = "12" Then
					sStr = Right(sStr, Len(sStr) - 2)
				ElseIf sPartData = "14" Then
					sStr = Right(sStr, Len(sStr) - 2)
				ElseIf sPartData = "1B" Then
					sStr = Right(sStr, Len(sStr) - 2)

				Else
					' Not a printer control character
					sDataProcessed &= GeneralConvert.Hex2String(Left(sStr, 2))
					sStr = Right(sStr, Len(sStr) - 2)

				End If
			End While

			sReceiptData = sDataProcessed

			Return True
		Catch
			Log.AppError("RemovePrinterControlChars")
			Return False
		End Try
	End Function
	''' <summary>
	''' Puts 0D before every 0A without looking at the byte before it, so 41 0A becomes 41 0D 0A.
	''' The result goes back through the ByRef argument.
	''' </summary>
	Private Function AddCarriageReturn(ByRef sReceiptData As String) As Boolean

		Dim sDataProcessed As String
		Dim sPartData As String
		Dim sStr As String

		Try
			sStr = GeneralConvert.String2Hex(sReceiptData)

			While Len(sStr) > 0

				sPartData = Left(sStr, 2)

				If sPartData = "0A" Then                       ' line feed is added so convert it to line feed + carriage return
					sDataProcessed &= GeneralConvert.Hex2String("0D")
					sDataProcessed &= GeneralConvert.Hex2String("0A")
					sStr = Right(sStr, Len(sStr) - 2)
				Else
					sDataProcessed &= GeneralConvert.Hex2String(Left(sStr, 2))
					sStr = Right(sStr, Len(sStr) - 2)

				End If
			End While

			sReceiptData = sDataProcessed

			Return True

		Catch
			Log.AppError("AddCarriageReturn")
			Return False
		End Try
	End Function
	Private Function AddLastLineChange(ByRef sReceiptData As String) As Boolean
		' Add changeline to receipt data if line changeline char is missing

		Try
			If Not Microsoft.VisualBasic.Right(sReceiptData, 1) = vbLf Then
				sReceiptData = GeneralConvert.TeeLoppuMerkki(sReceiptData, vbLf, sReceiptData.Length + 1)
			End If
			Return True

		Catch
			Log.AppError("AddLastLineChange")
			Return False
		End Try
	End Function

#End Region


End Class
