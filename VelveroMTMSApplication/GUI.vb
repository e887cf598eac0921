' Hosts an operator window inside the MTMS server. Command takes numbered requests, opens a
' ClientDialog form on a pool thread when one is needed, and in unattended pop-up mode also opens
' a KioskPopUp. It then drives the window through form states that decide which configured action
' each button runs. Button actions come from Gui.xml and label texts from Language.xml in the
' application folder; both are loaded at ServerStart and can be reloaded by command. For a list
' request, Command blocks under a lock while ListShow fills the choice buttons on the form's
' thread, and OnIPOSDialog_Click stores the reply in oDialogRsp and signals oWait. The forms' Load
' handlers set oDialog and oPopUp, and the threads that showed the forms clear them, so UI work
' goes through Invoke or an InvokeRequired check.
Imports System.IO
Imports System.Xml
Imports Velvero.MTMSInterface
Imports Velvero.MTMSTools
Imports System.Threading

Public Class GUI
    Implements IApplication, IStatProvider, ISettingsProvider, ISettings

    Public Event CommandConnection(ByVal lCommand As Integer, ByVal lConnectionID As Long, ByRef oCommand As IMTMSCommand, ByRef oResponse As IMTMSResponse) Implements Velvero.MTMSInterface.IApplication.CommandConnection
    Public Event CommandConnectionNoResponse(ByVal lConnectionID As Long, ByRef oCommand As MTMSInterface.IMTMSCommand) Implements IApplication.CommandConnectionNoResponse
    ''' <summary>
    ''' Raised to hand a command to another application. The handler fills oResponse by reference,
    ''' and the callers here read its Status right after raising the event.
    ''' </summary>
    Public Event CommandRedirect(ByVal iAppType As Integer, ByVal iAppIDFrom As Integer, ByVal lConnectionID As Long, ByRef oCommand As IMTMSCommand, ByRef oResponse As IMTMSResponse) Implements Velvero.MTMSInterface.IApplication.CommandRedirect

    'Form variables
    Private WithEvents oDialog As ClientDialog
    ''' <summary>
    ''' Cancel picture on the pop-up. GetButton maps clicks on it to button slot 8, the ninth arrBtn
    ''' entry.
    ''' </summary>
    Private WithEvents oPicBox As PictureBox
    ''' <summary>
    ''' Close picture on the pop-up. SetFormState shows it in IDLE and hides it during a
    ''' transaction.
    ''' </summary>
    Private WithEvents oCloseBox As PictureBox

    'Application variables
    Private Const iDefaultApplicationID As Integer = 20903
    Private Const sDefaultShortName As String = "AppGUI"
    Private ReadOnly Log As New LogWriter("AppGUI.Application", sDefaultShortName)
    ''' <summary>
    ''' Signalled by OnIPOSDialog_Click and awaited by the list-request branch of Command.
    ''' </summary>
    Private ReadOnly oWait As New WaitHandle()
    ''' <summary>
    ''' Runs the window threads and the asynchronous redirects. ShowDialog keeps a pool thread busy
    ''' for as long as its window stays open.
    ''' </summary>
    Private ReadOnly oPool As New MTMSTools.ThreadPool(0)
    ''' <summary>
    ''' Applications that Execute_Language notifies of a new language code. It is replaced only when
    ''' LoadGUI gets through the whole Applications section.
    ''' </summary>
    Private arrAppl As SafeCollection
    Private ReadOnly Setting As New SettingPrivate
    Private ReadOnly oStats As New StatsPrivate
    Private bApplicationRunning As Boolean = False
    ''' <summary>
    ''' Request whose Data the form-thread methods ListShow and DialogShow parse. Command writes it
    ''' under SyncLock Me.
    ''' </summary>
    Private oDialogCmd As IMTMSCommand
    ''' <summary>
    ''' Reply set by OnIPOSDialog_Click. Command clears it before each list request, so a reply left
    ''' over from an earlier question is not taken as the answer to a new one.
    ''' </summary>
    Private oDialogRsp As IMTMSResponse
    ''' <summary>
    ''' Messages of the current language only. It is Nothing when loading failed, and GetTextByEnum
    ''' then falls back to enum names.
    ''' </summary>
    Private arrMessages As SafeCollection
    ''' <summary>
    ''' Nine slots, indexed by the Btn ID from Gui.xml minus one. Slots 0 to 7 are btn1 to btn8, and
    ''' slot 8 is the pop-up cancel picture.
    ''' </summary>
    Private ReadOnly arrBtn(8) As Btn
    ''' <summary>
    ''' Indexed by eGuiButtons. The IPOS slots hold the selection Id of the current question, and
    ''' the Func slots hold the eMessages meaning of each function key.
    ''' </summary>
    Private arrButtons(16) As Object
    ''' <summary>
    ''' Current page of the on-screen key captions; ChangeInputTexts starts it at 1 and keeps it in
    ''' step.
    ''' </summary>
    Private iInputIndex As Integer
    Private oPopUp As KioskPopUp
    Private oCancelPic As Image
    Private oCancelDisabledPic As Image
    Private oClosePic As Image
    ''' <summary>
    ''' State that decides button actions. It starts as UNKNOWN, and SetFormState records only IDLE,
    ''' TRANSACTION, STARTUP and INPUT here.
    ''' </summary>
    Private iFormState As FormState

    ''' <summary>
    ''' Holds the values that ISettings Read and Write pass to SettingBase for the keys they don't
    ''' handle themselves.
    ''' </summary>
    Private Class SettingPrivate
        Inherits SettingBase

        'Common Setting
        Protected Friend MTMSID As Integer
        Protected Friend DebugMode As Boolean = False
        Protected Friend ApplicationID As Integer = iDefaultApplicationID

        'Application Setting
        Protected Friend BroadCast As String = "GUI"
        Protected Friend NoParamsRetry As Integer = 60
        ''' <summary>
        ''' Folder for the working copies Language.xml and Gui.xml. ServerStart creates it and seeds
        ''' it only when it does not exist yet.
        ''' </summary>
        Protected Friend ApplicationFolder As String = AppDomain.CurrentDomain.BaseDirectory & "ApplicationData_20903\"
        Protected Friend TerminalSettingApplicationFolder As String = AppDomain.CurrentDomain.BaseDirectory & "ApplicationData_20900\"
        Protected Friend LanguageXML As String = "Language.xml"
        Protected Friend LoadOnStartUp As Boolean = False
        ''' <summary>
        ''' Milliseconds Command waits for a new window to come up before returning Status_FAILED.
        ''' </summary>
        Protected Friend DialogWait As Integer = 5000
        ''' <summary>
        ''' ListShow compares these with the upper-cased Text of a selection: a match with Yes
        ''' colours the choice green, a match with No colours it pink.
        ''' </summary>
        Protected Friend Yes As String = "DEFAULT_YES"
        Protected Friend No As String = "DEFAULT_NO"
        ''' <summary>
        ''' Milliseconds a list request waits for an answer when the request has no Timeout
        ''' attribute.
        ''' </summary>
        Protected Friend UITimeout As Integer = 60000
        ''' <summary>
        ''' Seconds, held as text and converted with CDbl, that a display-only dialog stays shown
        ''' when it has no Timeout; "3" gives 3000 ms.
        ''' </summary>
        Protected Friend DisplayTimer As String = "3"
        ''' <summary>
        ''' Application that receives command 261 through CommandRedirect.
        ''' </summary>
        Protected Friend ECRInterFaceAppID As Integer = 23555
        ''' <summary>
        ''' Picks which &lt;id&gt;_Gui.xml beside the executable is copied to the working Gui.xml;
        ''' command 6003 replaces the value.
        ''' </summary>
        Protected Friend TerminalAppId As Integer = 20902
        Protected Friend Maximized As Boolean = True
        Protected Friend MinimizeInEnd As Boolean = True
        Protected Friend Language As String = "en"
        ''' <summary>
        ''' In unattended mode, IDLE and TRANSACTION handle the KioskPopUp instead of the dialog
        ''' window.
        ''' </summary>
        Protected Friend Unattended As Boolean = False
        Protected Friend UnattendedStartMinimized As Boolean = True
        Protected Friend UsePopUp As Boolean = True
        Protected Friend PopUpBackColor As String = "Black"
        Protected Friend PopUpFormBackColor As String = "Black"
        Protected Friend PopUpForeColor As String = "White"
        ''' <summary>
        ''' With PopUp.bmp present these place the display label inside the picture. Without it they
        ''' set the pop-up window's own bounds.
        ''' </summary>
        Protected Friend PopUpTop As Integer = 180
        Protected Friend PopUpLeft As Integer = 100
        Protected Friend PopUpWidth As Integer = 400
        Protected Friend PopUpHeight As Integer = 164
        Protected Friend PopUpFont As String = "Arial"
        Protected Friend PopUpFontSize As Integer = 24
        ''' <summary>
        ''' Position of the cancel picture on the pop-up. When both pictures exist, the close
        ''' picture goes above it.
        ''' </summary>
        Protected Friend PopUpCancelTop As Integer = 621
        Protected Friend PopUpCancelLeft As Integer = 748
    End Class

    ''' <summary>
    ''' Counters exposed through the Stats property.
    ''' </summary>
    Private Class StatsPrivate
        Inherits StatBagBase

        Protected Friend Command As Long
        Protected Friend UnknownCommand As Long
        Protected Friend GetParamsFailed As Long
        Protected Friend LoadMessagesFailed As Long
        Protected Friend DialogStarted As Long
        Protected Friend DialogStartFailed As Long
        Protected Friend PopUpStarted As Long
        Protected Friend PopUpStartFailed As Long
        Protected Friend PopUpAlreadyStarted As Long

    End Class

    ''' <summary>
    ''' Action run by a GUI button. The returned Boolean selects whether the OkID or the FailedID
    ''' message is shown.
    ''' </summary>
    Public Delegate Function DelExecute(ByVal oValue As Object) As Boolean
    ''' <summary>
    ''' One Execute entry from Gui.xml: the action, its argument, and the message IDs for the button
    ''' label and for the result.
    ''' </summary>
    Private Class Exec
        Protected Friend ID As Integer
        Protected Friend Execute As DelExecute
        Protected Friend Value As Object
        ''' <summary>
        ''' Message ID that SetBtn shows as the button text. OnBtn_Click compares it with btnCancel
        ''' while a question is open.
        ''' </summary>
        Protected Friend MsgID As Integer
        Protected Friend OkID As Integer
        Protected Friend FailedID As Integer
        ''' <summary>
        ''' Whether OnBtn_Click enables the button again after the action. Otherwise it stays
        ''' disabled until SetBtn runs for the next state.
        ''' </summary>
        Protected Friend EnabledAfter As Boolean
    End Class

    ''' <summary>
    ''' Command to redirect to another application. Data comes from the hex Data attribute and stays
    ''' Nothing when that attribute is absent.
    ''' </summary>
    Private Class ManCmd

        Protected Friend AppType As Integer
        Protected Friend Command As Integer
        Protected Friend Data() As Byte
        ''' <summary>
        ''' When true, the redirect runs on the pool and the button action reports success at once.
        ''' </summary>
        Protected Friend Async As Boolean

    End Class

    ''' <summary>
    ''' One action per form state. A Nothing entry disables the button in that state.
    ''' </summary>
    Private Class Btn
        Protected Friend ExecStart As Exec
        Protected Friend ExecIdle As Exec
        Protected Friend ExecInput As Exec
        Protected Friend ExecTrans As Exec
    End Class

    ''' <summary>
    ''' AppType is kept as text, so it can be a number or a setting name that is resolved when the
    ''' language changes.
    ''' </summary>
    Private Class Appl
        Protected Friend AppType As String
        Protected Friend Command As Integer
    End Class

    ''' <summary>
    ''' Indexes into arrButtons. GetButton returns these values for the choice and function buttons.
    ''' </summary>
    Private Enum eGuiButtons
        Unknown = 0
        IPOS1 = 1
        IPOS2 = 2
        IPOS3 = 3
        Btn1 = 4
        Btn2 = 5
        Btn3 = 6
        Btn4 = 7
        Btn5 = 8
        Btn6 = 9
        IPOS4 = 10
        Func1 = 11
        Func2 = 12
        Func3 = 13
        Func4 = 14
        Btn7 = 15
        Btn8 = 16
    End Enum

    ''' <summary>
    ''' Label text from Language.xml. ID matches the eMessages values and the MsgID, OkID and
    ''' FailedID numbers in Gui.xml.
    ''' </summary>
    Private Class Message
        Public ID As Integer
        Public Value As String
    End Class

    ''' <summary>
    ''' IDs of the messages in Language.xml. GetTextByEnum shows the member name when no message
    ''' with that ID is loaded.
    ''' </summary>
    Private Enum eMessages
        Unknown = 0
        lblDisplayInfoIDLE = 1
        btnCancel = 2
        btnCloseWindow = 3
        btnKey1 = 4
        btnKey2 = 5
        btnKey3 = 6
        btnKey4 = 7
        btnKey5 = 8
        btnKey6 = 9
        btnKey7 = 10
        btnKey8 = 11
        btnKey9 = 12
        btnKey10 = 13
        btnKey11 = 14
        btnKey12 = 15
        btnDel = 16
        btnClear = 17
        QuestionIsOpen = 18
        btnInputFW = 19
        btnInputBW = 20
        btnOpenMg = 21
        lblMgOpened = 22
        btnTerminalInfo = 23

        lblDisplayInfoTransaction = 24
        lblDisplayInfoWaitingForPOS = 25
        SendOffline = 26
        EndOfDay = 27
        AdminReady = 28
    End Enum

    ''' <summary>
    ''' Background of lblMessage chosen by SetMessage: none, red or light blue.
    ''' </summary>
    Private Enum eSetMessage
        Normal = 0
        _Error = 1
        Forced = 2
    End Enum

    ''' <summary>
    ''' STARTUP, IDLE, TRANSACTION and INPUT decide which Exec a button runs. MAXIMIZED, MINIMIZED
    ''' and HIDDEN only change the window.
    ''' </summary>
    Private Enum FormState
        UNKNOWN = 0
        IDLE = 1
        TRANSACTION = 2
        STARTUP = 3
        INPUT = 4
        MAXIMIZED = 5
        MINIMIZED = 6
        HIDDEN = 7
    End Enum

    ''' <summary>
    ''' Used to call the same methods again on the form's thread through Invoke.
    ''' </summary>
    Private Delegate Sub DelSetFormState(ByVal eState As FormState)
    Private Delegate Sub DelSetDisplayBackColor(ByVal oColor As Color)
    Private Delegate Sub dDisableIPOSButtons()

    ''' <summary>
    ''' Polling signal between the UI thread that answers a question and the Command thread that
    ''' waits for the answer.
    ''' </summary>
    Private Class WaitHandle

        ''' <summary>
        ''' Milliseconds between checks of the flag.
        ''' </summary>
        Private iPollDelay As Integer = 50
        ''' <summary>
        ''' Held as Object because Interlocked.Exchange has no Boolean overload; the Object overload
        ''' swaps the boxed value.
        ''' </summary>
        Private bSet As Object = False

        Public Property PollDelay() As Integer
            Get
                Return Me.iPollDelay
            End Get
            Set(ByVal value As Integer)
                Me.iPollDelay = value
            End Set
        End Property

        ''' <summary>
        ''' Returns True as soon as the flag is seen set within iTimeout ms, and clears it. On
        ''' timeout it also clears the flag, so a signal that comes late is dropped before the next
        ''' wait. Ticks divided by 10000 give milliseconds. With the 50 ms delay, a 60000 ms timeout
        ''' makes up to about 1200 checks, and a signal is noticed up to one delay late.
        ''' </summary>
        Public Function WaitOne(ByVal iTimeout As Integer) As Boolean
            Dim lNow As Long = Now.Ticks \ 10000

            Do While Now.Ticks \ 10000 - lNow < iTimeout
                If CBool(Me.bSet) Then
                    Threading.Interlocked.Exchange(Me.bSet, False)
                    Return True
                Else
                    Thread.Sleep(Me.iPollDelay)
                End If
            Loop

            Threading.Interlocked.Exchange(Me.bSet, False)
            Return False
        End Function


        ''' <summary>
        ''' Sets the flag, so the next WaitOne check returns True.
        ''' </summary>
        Public Sub SetEvent()

            Threading.Interlocked.Exchange(Me.bSet, True)
        End Sub

    End Class

    ''' <summary>
    ''' Takes the three characters after "Version=" in the assembly's full name. These are the major
    ''' and minor numbers with their dot when both are single digits.
    ''' </summary>
    Private Shared sLongName As String = "Application GUI v" & Mid(System.Reflection.Assembly.GetExecutingAssembly.FullName, InStr(System.Reflection.Assembly.GetExecutingAssembly.FullName, "Version=") + 8, 3)

    Private Function List() As String() Implements ISettings.List
        Return Setting.List()
    End Function

    ''' <summary>
    ''' The keys shortname, running, applicationid and stats are answered here. Any other key goes
    ''' to the SettingBase reader. An exception is logged and gives Nothing.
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
                    Return Log.Stats.StatString("Log.")
            End Select

            Return Setting.Read(sSetting)

        Catch ex As Exception

            Log.AppError("SettingRead")
            Return Nothing

        End Try
    End Function

    ''' <summary>
    ''' debugmode also switches the log, log replaces the log target, and applicationid goes through
    ''' the ApplicationID property so the log short name follows. Other keys are passed on, and
    ''' their result is returned as is.
    ''' </summary>
    Private Function Write(ByVal sSetting As String, ByRef oValue As Object) As Boolean Implements ISettings.Write
        Try

            Select Case LCase(sSetting)
                Case "debugmode"
                    Setting.DebugMode = CBool(oValue)
                    Log.DebugMode = CBool(oValue)
                Case "log"
                    Log.TargetLog = oValue
                Case "applicationid"
                    ApplicationID = CInt(oValue)
                Case Else
                    Return Setting.Write(sSetting, oValue)
            End Select

            Return True

        Catch ex As Exception

            Log.AppError("SettingWrite")
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Fills the settings from XML through the shared helper, with this object as the ISettings
    ''' target.
    ''' </summary>
    Private Function ReadXML(ByRef oNodeSettings As XmlNode) As Boolean Implements ISettings.ReadXML
        Return SettingBase.ReadXMLTo(oNodeSettings, Me)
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
    ''' Setting the ID also renames the log. The default 20903 keeps AppGUI; any other value, such
    ''' as 20904, gives AppGUI.20904.
    ''' </summary>
    Public Property ApplicationID() As Integer Implements IApplication.ApplicationID
        Get
            Return Setting.ApplicationID
        End Get
        Set(ByVal iValue As Integer)
            Setting.ApplicationID = iValue
            If Setting.ApplicationID = iDefaultApplicationID Then
                Log.ShortName = sDefaultShortName
            Else
                Log.ShortName = "AppGUI." & Setting.ApplicationID
            End If
        End Set
    End Property

    Public ReadOnly Property Name() As String Implements IApplication.Name
        Get
            If Setting.DebugMode Then
                Return sLongName & " (DebugMode)"
            End If
            Return sLongName
        End Get
    End Property

    ''' <summary>
    ''' Entry point for MTMS commands. It returns Status_NotAvailable between ServerStop and the
    ''' next ServerStart, and Status_FAILED on any exception. Each numbered case below returns its
    ''' own status, and numbers that match no case fall through to Status_UnknownCommand.
    ''' </summary>
    Public Function Command(ByVal lConnectionID As Long, ByRef oCommand As IMTMSCommand) As IMTMSResponse Implements IApplication.Command
        Try

            If bApplicationRunning = False Then Return MTMSResponse.Status_NotAvailable

            oStats.Command += 1

            Select Case oCommand.Command

                ' These commands need the dialog, so the window is created first if it is missing.
                ' In unattended pop-up mode the pop-up is created too.
                Case 1, 3, 1001, 1002, 1004, 6004

                    Dim oNode As XmlNode
                    ' Commands that need the dialog start it on demand on a pool thread. The loop
                    ' then polls every 100 ms for up to DialogWait ms (5000 by default) until
                    ' the form handed out by ClientDialog_Load takes an Invoke, which under Mono
                    ' is only once its Load has ended, so that its Load comes first.
                    If oDialog Is Nothing Then
                        Log.Write("No dialog window - starting..")

                        'Start dialog
                        oPool.Execute(AddressOf ThreadDialog, Nothing)

                        ' Start time in milliseconds for the DialogWait loop.
                        Dim lStartingtime As Long = Now.Ticks \ 10000

                        Do While Setting.DialogWait > Now.Ticks \ 10000 - lStartingtime
                            Thread.Sleep(100)
                            If Not oDialog Is Nothing AndAlso oDialog.InvokeRequired Then Exit Do
                        Loop

                        ' Still Nothing after DialogWait means ClientDialog_Load did not run in
                        ' time.
                        If oDialog Is Nothing Then
                            oStats.DialogStartFailed += 1
                            Log.Write("Dialog window failed to start in " & Setting.DialogWait)
                            Return MTMSResponse.Status_FAILED
                        End If

                        ' A newly started dialog leaves the topmost order and, with MinimizeInEnd,
                        ' is minimized before the requested state below is applied. Neither state
                        ' is recorded, so iFormState stays STARTUP.
                        SetFormState(FormState.HIDDEN)

                        If Setting.MinimizeInEnd = True Then
                            SetFormState(FormState.MINIMIZED)
                        End If

                    End If

                    ' Same start-and-wait pattern for the pop-up, which PopUp_Load assigns to
                    ' oPopUp.
                    If Setting.Unattended = True Then
                        If Setting.UsePopUp = True Then
                            If oPopUp Is Nothing Then
                                Log.Write("No popup window - starting..")

                                'Start popup
                                oPool.Execute(AddressOf ThreadPopUp, Nothing)

                                Dim lStartingtime As Long = Now.Ticks \ 10000

                                Do While Setting.DialogWait > Now.Ticks \ 10000 - lStartingtime
                                    Thread.Sleep(100)
                                    If Not oPopUp Is Nothing AndAlso oPopUp.InvokeRequired Then Exit Do
                                Loop

                                If oPopUp Is Nothing Then
                                    oStats.PopUpStartFailed += 1
                                    Log.Write("PopUp window failed to start in " & Setting.DialogWait)
                                    Return MTMSResponse.Status_FAILED
                                End If
                            End If
                        End If
                    End If


                    Select Case oCommand.Command

                        ' Starting and stopping a transaction only switch the form state, which
                        ' also swaps the button actions through SetBtn.
                        Case 1
                            If Setting.DebugMode = True Then Log.Write("StartTransaction")
                            SetFormState(FormState.TRANSACTION)
                            Return New MTMSResponse(MTMSStatus.Status_OK)
                        Case 3
                            If Setting.DebugMode = True Then Log.Write("StopTransaction")
                            SetFormState(FormState.IDLE)
                            Return New MTMSResponse(MTMSStatus.Status_OK)
                        Case 1001, 1002
                            ' The lock serialises list and display requests. A second request
                            ' waits here until the first has been answered or has timed out.
                            SyncLock Me
                                Log.Write(GeneralConvert.Bytes2String(oCommand.Data))

                                oDialogCmd = oCommand
                                oDialogRsp = Nothing
                                ' State to restore afterwards. STARTUP is restored as IDLE, so the
                                ' buttons show their idle actions.
                                Dim eLastState As FormState = Me.iFormState
                                If eLastState = FormState.STARTUP Then eLastState = FormState.IDLE

                                SetFormState(FormState.INPUT)

                                ' ListShow runs on the form's thread and returns the timeout in
                                ' ms. It returns 0 when the request can't be read or anything in
                                ' it fails, and that is reported as TerminalBusy.
                                Dim lTimeOut As Integer = CInt(oDialog.Invoke(New dListShow(AddressOf ListShow)))

                                If lTimeOut = 0 Then
                                    SetFormState(eLastState)
                                    Return New MTMSResponse(MTMSStatus.Status_TerminalBusy)
                                End If

                                ' The answer counts only when the wait is signalled and a reply
                                ' was stored. If building the answer fails, OnIPOSDialog_Click
                                ' stores TerminalBusy as the reply.
                                If Me.oWait.WaitOne(lTimeOut) = True AndAlso Not oDialogRsp Is Nothing Then
                                    SetFormState(eLastState)
                                    Return oDialogRsp
                                Else
                                    Log.Write("TIMEOUT in listselect user entry")
                                    SetFormState(eLastState)
                                    ' On timeout the choice buttons are disabled and the input is
                                    ' cleared, so the open question can no longer be answered.
                                    oDialog.Invoke(New dDisableIPOSButtons(AddressOf DisableIPOSButtons))
                                    Return MTMSResponse.Status_FAILED
                                End If
                            End SyncLock
                        Case 1004

                            Log.Write(GeneralConvert.Bytes2String(oCommand.Data))

                            ' Parse failures are only logged. The node checks below then find no
                            ' DialogRq element.
                            Dim oDocument As New XmlDocument
                            Try
                                oDocument.LoadXml(GeneralConvert.Bytes2String(oCommand.Data))
                            Catch
                                Log.Write("Failed to load dialog message")
                            End Try

                            oNode = oDocument.Item("DialogRq")
                            If Not oNode Is Nothing Then
                                oNode = oNode.Item("Data")
                            End If

                            ' With no Data node, the attribute access below throws, and the outer
                            ' Catch returns Status_FAILED.
                            If oNode Is Nothing Then
                                Log.Write("DialogRq/Data node not found")
                            End If

                            SyncLock Me
                                ' Set under the lock, so that an open question keeps its request.
                                oDialogCmd = oCommand

                                ' CmdType D shows the text on a red display for a while and then
                                ' restores white, holding the lock and the calling thread all that
                                ' time. For example, with no Timeout and DisplayTimer "3" it
                                ' sleeps 3000 ms, and with Timeout="1500" it sleeps 1500 ms.
                                If oNode.Attributes("CmdType").Value = "D" Then
                                    ' Called from the command thread; SetDisplayBackColor moves
                                    ' the call onto the form's thread itself.
                                    SetDisplayBackColor(Color.Red)
                                    ' DialogShow must run before PopUpShow, because PopUpShow
                                    ' copies the dialog's display text.
                                    oDialog.Invoke(New EventHandler(AddressOf DialogShow))
                                    If Not oPopUp Is Nothing Then
                                        oPopUp.Invoke(New EventHandler(AddressOf PopUpShow))
                                    End If

                                    If oNode.Attributes("Timeout") Is Nothing OrElse oNode.Attributes("Timeout").Value = "" Then
                                        Thread.Sleep(CInt(CDbl(Setting.DisplayTimer) * 1000))
                                    Else
                                        Thread.Sleep(CInt(oNode.Attributes("Timeout").Value))
                                    End If

                                    SetDisplayBackColor(Color.White)
                                    Return MTMSResponse.Status_OK

                                ElseIf oNode.Attributes("CmdType").Value = "A" AndAlso Not oNode.Attributes("EventId") Is Nothing AndAlso oNode.Attributes("EventId").Value = "100257" Then
                                    oDialog.Invoke(New MethodInvoker(Sub() oDialog.btn8.Enabled = False))
                                End If

                                oDialog.Invoke(New EventHandler(AddressOf DialogShow))
                                If Not oPopUp Is Nothing Then
                                    oPopUp.Invoke(New EventHandler(AddressOf PopUpShow))
                                End If
                            End SyncLock
                            Return MTMSResponse.Status_OK

                        Case 6004
                            SetFormState(FormState.MAXIMIZED)

                            Return MTMSResponse.Status_OK

                    End Select

                ' Closes the dialog on its own thread. ThreadDialog then clears oDialog, so the
                ' next dialog command opens a new window.
                Case 2
                    If Not oDialog Is Nothing Then oDialog.Invoke(New EventHandler(AddressOf CloseDialog))
                    Return MTMSResponse.Status_OK
                ' Forwards the request to the ECR interface application. The forwarded status is
                ' only logged, and the caller gets OK.
                Case 261

                    Log.Write(GeneralConvert.Bytes2String(oCommand.Data))

                    Dim oResponse As IMTMSResponse
                    RaiseEvent CommandRedirect(Setting.ECRInterFaceAppID, iDefaultApplicationID, 0, oCommand, oResponse)
                    If oResponse.Status <> MTMSStatus.Status_OK Then
                        Log.Write("Bonus request response status: " & oResponse.StatusName)
                    End If
                    Return MTMSResponse.Status_OK

                ' The data is logged and the command is acknowledged.
                Case 1101

                    Log.Write(GeneralConvert.Bytes2String(oCommand.Data))
                    Return MTMSResponse.Status_OK

                ' Returns OK once the file exists, even when loading finds no messages; only a
                ' missing file gives FAILED.
                Case 5008

                    'Load language xml from ApplicationData_20903/Language.xml

                    If File.Exists(Setting.ApplicationFolder & "Language.xml") Then
                        arrMessages = LoadMessages(FileMisc.FileRead(Setting.ApplicationFolder & "Language.xml"))
                        If arrMessages Is Nothing Then oStats.LoadMessagesFailed += 1
                        Return MTMSResponse.Status_OK
                    End If

                    Return MTMSResponse.Status_FAILED

                Case 6003

                    ' Data carries the terminal application ID as decimal text. A non-numeric
                    ' value throws, and the command returns Status_FAILED.
                    Setting.TerminalAppId = CInt(GeneralConvert.Bytes2String(oCommand.Data))

                    'Copy Terminal App id Gui.xml to ApplicationData_20903
                    If File.Exists(AppDomain.CurrentDomain.BaseDirectory & Setting.TerminalAppId & "_Gui.xml") Then
                        If File.Exists(Setting.ApplicationFolder & "Gui.xml") Then File.Delete(Setting.ApplicationFolder & "Gui.xml")
                        File.Copy(AppDomain.CurrentDomain.BaseDirectory & Setting.TerminalAppId & "_Gui.xml", Setting.ApplicationFolder & "Gui.xml")
                    End If

                    ' Reloads from the working copy, whether or not a new copy was just made.
                    If File.Exists(Setting.ApplicationFolder & "Gui.xml") Then
                        LoadGUI(FileMisc.FileRead(Setting.ApplicationFolder & "Gui.xml"))
                    End If

                    Return MTMSResponse.Status_OK

            End Select

            ' Reached only for command numbers not handled above.
            oStats.UnknownCommand += 1
            Log.Write("UnknownCommand", lConnectionID)

            Return MTMSResponse.Status_UnknownCommand

        Catch ex As Exception

            'Catch possible errors (make sure you have all error traps in your code, to avoid server crash)
            Log.AppError("Command", lConnectionID)
            Return MTMSResponse.Status_FAILED

        End Try

    End Function
 
    Public Sub NotifyConnectionClose(ByVal sConnectioName As String, ByVal lConnectionID As Long) Implements IApplication.NotifyConnectionClose

        'You may use this function get connection close events

    End Sub

    ''' <summary>
    ''' Returns False for every client.
    ''' </summary>
    Public Function AddClient(ByRef oNodeSettings As System.Xml.XmlNode) As Boolean Implements IApplication.AddClient

        'Parameter oNodeSettings contains settings from admin xml for certain client

        'You may use this for caching client settings when they connect,
        'so you don't have to open xml when you need those.

        Return False

    End Function

    Public Sub NotifyConnectionOpen(ByVal sConnectionName As String, ByVal lConnectionID As Long) Implements IApplication.NotifyConnectionOpen

        'You may use this function get connection open events

    End Sub

    ''' <summary>
    ''' Sets the running flag first, so Command accepts requests, and then prepares the files. An
    ''' exception returns False, and the flag stays set.
    ''' </summary>
    Public Function ServerStart() As Boolean Implements IApplication.ServerStart

        'This function is for starting your applications comm. server (if needed)

        Try

            bApplicationRunning = True

            ' Seeding happens only when the folder is created, so existing working copies are not
            ' overwritten here.
            If Not Directory.Exists(Setting.ApplicationFolder) Then
                Directory.CreateDirectory(Setting.ApplicationFolder)

                If File.Exists(AppDomain.CurrentDomain.BaseDirectory & "20903_Language.xml") Then
                    File.Copy(AppDomain.CurrentDomain.BaseDirectory & "20903_Language.xml", Setting.ApplicationFolder & "Language.xml")
                End If
                If File.Exists(AppDomain.CurrentDomain.BaseDirectory & Setting.TerminalAppId & "_Gui.xml") Then
                    File.Copy(AppDomain.CurrentDomain.BaseDirectory & Setting.TerminalAppId & "_Gui.xml", Setting.ApplicationFolder & "Gui.xml")
                End If

            End If

            ' If the file is absent or unreadable and arrMessages is still Nothing, this is
            ' counted in LoadMessagesFailed.
            If File.Exists(Setting.ApplicationFolder & "Language.xml") Then
                arrMessages = LoadMessages(FileMisc.FileRead(Setting.ApplicationFolder & "Language.xml"))
            End If

            If arrMessages Is Nothing Then oStats.LoadMessagesFailed += 1

            If File.Exists(Setting.ApplicationFolder & "Gui.xml") Then
                LoadGUI(FileMisc.FileRead(Setting.ApplicationFolder & "Gui.xml"))
            End If
            ' With LoadOnStartUp the windows open now instead of on the first command. Nothing
            ' here waits for them.
            If Setting.LoadOnStartUp = True Then
                oPool.Execute(AddressOf ThreadDialog, Nothing)

                If Setting.Unattended = True AndAlso Setting.UsePopUp = True Then
                    oPool.Execute(AddressOf ThreadPopUp, Nothing)
                End If
            End If

            Log.Write("Start " & Name)

            Return True

        Catch ex As Exception

            Log.AppError("ServerStart")
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Clears the flag first, so Command refuses new requests, then closes each window on its own
    ''' thread. The threads that showed the windows clear the references.
    ''' </summary>
    Public Function ServerStop() As Boolean Implements IApplication.ServerStop

        'This function is for stopping your applications comm. server (if needed)

        Try

            bApplicationRunning = False

            If Not oDialog Is Nothing Then oDialog.Invoke(New EventHandler(AddressOf CloseDialog))

            If Not Me.oPopUp Is Nothing Then Me.oPopUp.Invoke(New EventHandler(AddressOf ClosePopUp))


            Log.Write("Stop " & Name)
            Return True

        Catch ex As Exception

            Log.AppError("ServerStop")
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Builds the message list for Setting.Language from a Messages document. It returns Nothing on
    ''' a parse error, a missing root, no matching messages or any exception.
    ''' </summary>
    Private Function LoadMessages(ByRef sXML As String) As SafeCollection

        Try

            Dim oDocument As New XmlDocument
            Dim oNode As XmlNode

            Try
                oDocument.LoadXml(sXML)

            Catch
                Log.Write("Failed to load messages")
                Return Nothing

            End Try

            Dim oColl As New SafeCollection

            oNode = oDocument.Item("Messages")

            If oNode Is Nothing Then
                Log.Write("LoadMessages: Messages not found")
                Return Nothing
            End If


            ' A version mismatch is only logged. A missing ApplicationVersion attribute throws,
            ' and the whole load returns Nothing.
            If oNode.Attributes("ApplicationVersion").Value <> GetAssemplyVersion() Then
                Log.Write("Differerence in parameter and assembly version.")

            End If

            ' Messages in other languages are skipped; for Language "fr", only nodes with
            ' Language="fr" are kept. IDs are not checked for duplicates, and GetMessageByID uses
            ' the first match.
            For Each oNode In oNode.ChildNodes
                Select Case LCase(oNode.Name)

                    Case "#comment"

                    Case "message"
                        Dim oItem As New Message
                        If oNode.Attributes("Language").Value = Setting.Language Then
                            oItem.ID = CInt(oNode.Attributes("Id").Value)
                            oItem.Value = oNode.Attributes("Value").Value
                            oColl.Add(oItem)
                        End If
                    Case Else
                        Log.Write("LoadMessages: Unknown node " & oNode.Name)
                End Select

            Next

            If oColl.Count > 0 Then

                Log.Write("Language file loaded OK")
                Return oColl

            End If
            Log.Write("No messages in language xml") 'No language "en", "fr" or de in xml?
            Return Nothing

        Catch ex As Exception

            Log.AppError("LoadMessages")
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Button action for ManCommand entries. In the synchronous case, the click handler waits for
    ''' the target application's response.
    ''' </summary>
    Private Function Execute_ManCmd(ByVal oValue As Object) As Boolean

        Dim oCmd As ManCmd = oValue
        If oCmd.Async = True Then
            oPool.Execute(AddressOf AsycExecute_ManCmd, oValue)

        Else

            Dim oResponse As IMTMSResponse

            ' Sent with iDefaultApplicationID as the source ID and connection 0.
            RaiseEvent CommandRedirect(oCmd.AppType, iDefaultApplicationID, 0, New MTMSCommand(oCmd.Command, oCmd.Data), oResponse)
            If oResponse.Status <> MTMSStatus.Status_OK Then
                Log.Write("Dialog response status: " & oResponse.StatusName)
                Return False
            End If
        End If

        Return True

    End Function

    ''' <summary>
    ''' Pool-thread form of the redirect. Its result is only logged, because the button action has
    ''' already returned.
    ''' </summary>
    Private Sub AsycExecute_ManCmd(ByVal oValue As Object)
        Dim oCmd As ManCmd = oValue
        Dim oResponse As IMTMSResponse

        RaiseEvent CommandRedirect(oCmd.AppType, iDefaultApplicationID, 0, New MTMSCommand(oCmd.Command, oCmd.Data), oResponse)
        If oResponse.Status <> MTMSStatus.Status_OK Then
            Log.Write("AsycExecute_ManCmd failed")
        End If

    End Sub

    ''' <summary>
    ''' Closes the dialog window. Its ThreadDialog then clears oDialog.
    ''' </summary>
    Private Function Execute_Close(ByVal oValue As Object) As Boolean
        Log.Write("Close dialog window")
        oDialog.Close()
        Return True
    End Function

    ''' <summary>
    ''' Switches the language. It reloads the messages, applies the current state again so labels
    ''' and button texts are redrawn, then sends the new code to each configured application.
    ''' </summary>
    Private Function Execute_Language(ByVal oValue As Object) As Boolean

        Setting.Language = oValue

        If File.Exists(Setting.ApplicationFolder & "Language.xml") Then
            arrMessages = LoadMessages(FileMisc.FileRead(Setting.ApplicationFolder & "Language.xml"))
            If arrMessages Is Nothing Then oStats.LoadMessagesFailed += 1

            ' STARTUP is redrawn as IDLE, because running STARTUP again would add every click
            ' handler a second time.
            Dim eState As FormState = iFormState
            If eState = FormState.STARTUP Then eState = FormState.IDLE
            SetFormState(eState)
        End If

        If Not arrAppl Is Nothing Then

            Dim oCmd As ManCmd
            For Each oAppl As Appl In arrAppl
                oCmd = New ManCmd
                ' AppType is either a number or the name of a setting whose value is the
                ' application type.
                If IsNumeric(oAppl.AppType) Then
                    oCmd.AppType = CInt(oAppl.AppType)
                Else
                    oCmd.AppType = Settings.Read(oAppl.AppType)
                End If
                oCmd.Command = oAppl.Command
                ' The language code is sent as the command data.
                oCmd.Data = GeneralConvert.String2Bytes(Setting.Language)
                Dim oResponse As IMTMSResponse
                RaiseEvent CommandRedirect(oCmd.AppType, iDefaultApplicationID, 0, New MTMSCommand(oCmd.Command, oCmd.Data), oResponse)
                ' The first non-OK response stops the loop and makes the action report failure.
                ' Applications later in the list are not told.
                If oResponse.Status <> MTMSStatus.Status_OK Then
                    Log.Write("Dialog response status: " & oResponse.StatusName)
                    Return False
                End If
            Next
        End If

        Return True

    End Function

    ''' <summary>
    ''' Reads Gui.xml in three sections, in order: Executes, then Buttons that refer to them by ID,
    ''' then Applications. A missing section stops the load there, so later sections keep their
    ''' earlier contents. Any exception is logged and also stops the load.
    ''' </summary>
    Private Sub LoadGUI(ByVal sXML As String)

        Try

            ' Starts empty, with upper bound -1, and grows by one for each Execute node.
            Dim arrExec(-1) As Exec
            Dim oDocument As New XmlDocument
            Dim oColl As SafeCollection
            Try
                oDocument.LoadXml(sXML)
            Catch
                Log.Write("Failed to load GUI file")
                Exit Sub
            End Try

            oColl = New SafeCollection

            Dim oNode As XmlNode

            oNode = oDocument.SelectSingleNode("GUI/Executes")

            If oNode Is Nothing Then
                Log.Write("LoadGUI: Executes node not found")
                Exit Sub
            End If

            Dim oExec As Exec
            Dim oCmd As ManCmd
            For Each oNode In oNode.ChildNodes
                Select Case LCase(oNode.Name)

                    Case "#comment"

                    Case "execute"

                        ReDim Preserve arrExec(UBound(arrExec) + 1)
                        oExec = New Exec
                        arrExec(UBound(arrExec)) = oExec
                        ' ID and MsgID are required. If either is missing the code throws, and the
                        ' load ends through the outer Catch.
                        oExec.ID = CInt(oNode.Attributes("ID").Value)
                        oExec.MsgID = CInt(oNode.Attributes("MsgID").Value)
                        If Not oNode.Attributes("OkID") Is Nothing Then oExec.OkID = CInt(oNode.Attributes("OkID").Value)
                        If Not oNode.Attributes("FailedID") Is Nothing Then oExec.FailedID = CInt(oNode.Attributes("FailedID").Value)
                        If Not oNode.Attributes("EnabledAfter") Is Nothing Then oExec.EnabledAfter = CBool(oNode.Attributes("EnabledAfter").Value)

                        ' An unknown Type leaves Execute as Nothing. A button bound to that entry
                        ' then ends in OnBtn_Click's Catch when clicked.
                        Select Case oNode.Attributes("Type").Value

                            Case "ManCommand"
                                oCmd = New ManCmd
                                If IsNumeric(oNode.Attributes("AppType").Value) Then
                                    oCmd.AppType = CInt(oNode.Attributes("AppType").Value)
                                Else
                                    ' A non-numeric AppType names a setting, read through
                                    ' ISettings.Read and converted to an integer.
                                    oCmd.AppType = CInt(Settings.Read(oNode.Attributes("AppType").Value))
                                End If
                                oCmd.Command = CInt(oNode.Attributes("Cmd").Value)
                                If Not oNode.Attributes("Data") Is Nothing Then
                                    ' Data is written as hex text in the file.
                                    oCmd.Data = GeneralConvert.Hex2Bytes(oNode.Attributes("Data").Value)
                                End If

                                If Not oNode.Attributes("Async") Is Nothing Then
                                    oCmd.Async = CBool(oNode.Attributes("Async").Value)
                                End If

                                oExec.Value = oCmd
                                oExec.Execute = AddressOf Execute_ManCmd
                            Case "Close"
                                oExec.Execute = AddressOf Execute_Close
                            Case "Language"
                                oExec.Value = oNode.Attributes("LanguageCode").Value 'en fr de
                                oExec.Execute = AddressOf Execute_Language
                            Case Else
                                Log.Write("Unknown type " & oNode.Attributes("Type").Value)
                        End Select
                End Select
            Next

            ' Buttons are read only after all Executes, so a button may refer to an Execute listed
            ' anywhere in that section.
            oNode = oDocument.SelectSingleNode("GUI/Buttons")

            If oNode Is Nothing Then
                Log.Write("LoadGUI: Buttons node not found")
                Exit Sub
            End If

            Dim oBtn As Btn
            For Each oNode In oNode.ChildNodes
                Select Case LCase(oNode.Name)

                    Case "#comment"

                    Case "btn"

                        oBtn = New Btn
                        ' IDs 1 to 9 fill arrBtn slots 0 to 8. Slots not named in the file keep
                        ' what an earlier load put there.
                        arrBtn(CInt(oNode.Attributes("ID").Value) - 1) = oBtn
                        ' An ID with no matching Execute stores Nothing, which disables the button
                        ' in that state.
                        If Not oNode.Attributes("ExecStart") Is Nothing Then oBtn.ExecStart = GetExecByID(CInt(oNode.Attributes("ExecStart").Value), arrExec)
                        If Not oNode.Attributes("ExecIdle") Is Nothing Then oBtn.ExecIdle = GetExecByID(CInt(oNode.Attributes("ExecIdle").Value), arrExec)
                        If Not oNode.Attributes("ExecInput") Is Nothing Then oBtn.ExecInput = GetExecByID(CInt(oNode.Attributes("ExecInput").Value), arrExec)
                        If Not oNode.Attributes("ExecTrans") Is Nothing Then oBtn.ExecTrans = GetExecByID(CInt(oNode.Attributes("ExecTrans").Value), arrExec)

                End Select
            Next
            oNode = oDocument.SelectSingleNode("GUI/Applications")

            If oNode Is Nothing Then
                Log.Write("LoadGUI: Applications node not found")
                Exit Sub
            End If

            Dim oAppl As Appl
            ' Applications collected here are published only after the loop, replacing the
            ' previous list as a whole.
            For Each oNode In oNode.ChildNodes
                Select Case LCase(oNode.Name)

                    Case "#comment"

                    Case "application"
                        oAppl = New Appl
                        oAppl.AppType = oNode.Attributes("AppType").Value
                        oAppl.Command = CInt(oNode.Attributes("Cmd").Value)
                        oColl.Add(oAppl)
                End Select
            Next
            Me.arrAppl = oColl

            Log.Write("GUI file loaded OK")

        Catch ex As Exception

            Log.AppError("LoadGUIButtons")

        End Try

    End Sub

    ''' <summary>
    ''' Linear search that returns the first Execute with the ID, or Nothing when none matches.
    ''' </summary>
    Private Shared Function GetExecByID(ByVal iID As Integer, ByVal arrExec() As Exec) As Exec
        For i As Integer = 0 To arrExec.Length - 1
            If arrExec(i).ID = iID Then
                Return arrExec(i)
            End If
        Next
    End Function

    ''' <summary>
    ''' Maps a clicked control to an index. The choice and function keys return eGuiButtons values
    ''' used with arrButtons. btn1 to btn8 return arrBtn slots 0 to 7, and the pop-up cancel picture
    ''' returns 8 (eGuiButtons.Btn5), the ninth slot. Any other sender gives 0.
    ''' </summary>
    Private Function GetButton(ByVal oSender As Object) As eGuiButtons

        If oSender Is oDialog.btnIPOS1 Then Return eGuiButtons.IPOS1
        If oSender Is oDialog.btnIPOS2 Then Return eGuiButtons.IPOS2
        If oSender Is oDialog.btnIPOS3 Then Return eGuiButtons.IPOS3
        If oSender Is oDialog.btnIPOS4 Then Return eGuiButtons.IPOS4
        If oSender Is oDialog.btn1 Then Return 0
        If oSender Is oDialog.btn2 Then Return 1
        If oSender Is oDialog.btn3 Then Return 2
        If oSender Is oDialog.btn4 Then Return 3
        If oSender Is oDialog.btn5 Then Return 4
        If oSender Is oDialog.btn6 Then Return 5
        If oSender Is oDialog.btn7 Then Return 6
        If oSender Is oDialog.btn8 Then Return 7
        If oSender Is oPicBox Then Return eGuiButtons.Btn5
        If oSender Is oDialog.BtnFunc1 Then Return eGuiButtons.Func1
        If oSender Is oDialog.BtnFunc2 Then Return eGuiButtons.Func2
        If oSender Is oDialog.BtnFunc3 Then Return eGuiButtons.Func3
        If oSender Is oDialog.BtnFunc4 Then Return eGuiButtons.Func4

    End Function

    ''' <summary>
    ''' Appends the key's caption to the input box while input is enabled and shorter than
    ''' MaxLength. For example, with MaxLength 4 and "123" typed, one more key is accepted.
    ''' </summary>
    Private Sub OnBtnKey_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Log.Debug("OnBtnKey_Click")
        If Not oDialog.txtInput.Enabled Then Exit Sub

        If Len(oDialog.txtInput.Text) < oDialog.txtInput.MaxLength Then
            oDialog.txtInput.Text = oDialog.txtInput.Text & CType(sender, Button).Text
        End If

        oDialog.txtInput.Focus()

    End Sub

    ''' <summary>
    ''' Runs the Exec configured for the clicked button in the current form state.
    ''' </summary>
    Private Sub OnBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Try

            Dim iNumber As Integer = GetButton(sender)

            If Setting.DebugMode Then Log.Write("OnBtn_Click: " & iNumber)

            Dim oBtn As Btn = arrBtn(iNumber)
            Dim oExec As Exec

            Select Case iFormState
                Case FormState.IDLE
                    oExec = oBtn.ExecIdle
                Case FormState.STARTUP
                    oExec = oBtn.ExecStart
                Case FormState.TRANSACTION
                    oExec = oBtn.ExecTrans
                Case FormState.INPUT
                    oExec = oBtn.ExecInput
            End Select

            ' An enabled btnIPOS1 means a question is open. Only an action labelled with the
            ' btnCancel message may run then; any other shows the QuestionIsOpen text in red.
            If oDialog.btnIPOS1.Enabled Then
                If oExec.MsgID <> eMessages.btnCancel Then
                    SetMessage(GetTextByEnum(eMessages.QuestionIsOpen), eSetMessage._Error, False)
                    Exit Sub
                End If
            End If
            ' The button is disabled while the action runs, so it can't be clicked again
            ' meanwhile. The picture also switches to its disabled image.
            If sender Is oPicBox Then
                oPicBox.Enabled = False
                oPicBox.Image = Me.oCancelDisabledPic
            Else
                CType(sender, Button).Enabled = False
            End If
            ' Runs on the thread that raised Click, so that window doesn't redraw until the action
            ' returns. A message ID of 0 leaves lblMessage unchanged.
            If oExec.Execute(oExec.Value) = True Then
                If oExec.OkID > 0 Then
                    oDialog.lblMessage.Text = GetTextByEnum(oExec.OkID)
                End If
            Else
                If oExec.FailedID > 0 Then
                    oDialog.lblMessage.Text = GetTextByEnum(oExec.FailedID)
                End If
            End If

            If oExec.EnabledAfter Then
                If sender Is oPicBox Then
                    oPicBox.Enabled = True
                    oPicBox.Image = Me.oCancelPic
                Else
                    CType(sender, Button).Enabled = True
                End If
            End If
        Catch

            Log.AppError("OnBtn_Click")

        End Try

    End Sub

    ''' <summary>
    ''' Clears and disables the input box. OnBtnKey_Click and OnBtnFunc_Click ignore clicks while it
    ''' is disabled.
    ''' </summary>
    Private Sub DisableTxtInput()
        oDialog.txtInput.Text = ""
        oDialog.txtInput.Enabled = False
    End Sub

    ''' <summary>
    ''' Shows page iIndex of the twelve key captions. When the first key has no text at that page,
    ''' page 1 is shown instead, which wraps the paging. Going back from page 1 asks for page 0: the
    ''' indexed lookup runs no step and returns no text, so the page wraps to 1.
    ''' </summary>
    Private Sub ChangeInputTexts(ByVal iIndex As Integer)
        Try

            If GetIndexedTextByEnum(eMessages.btnKey1, iIndex) = "" Then
                iIndex = 1
            End If

            oDialog.btnKey1.Text = GetIndexedTextByEnum(eMessages.btnKey1, iIndex)
            oDialog.btnKey2.Text = GetIndexedTextByEnum(eMessages.btnKey2, iIndex)
            oDialog.btnKey3.Text = GetIndexedTextByEnum(eMessages.btnKey3, iIndex)
            oDialog.btnKey4.Text = GetIndexedTextByEnum(eMessages.btnKey4, iIndex)
            oDialog.btnKey5.Text = GetIndexedTextByEnum(eMessages.btnKey5, iIndex)
            oDialog.btnKey6.Text = GetIndexedTextByEnum(eMessages.btnKey6, iIndex)
            oDialog.btnKey7.Text = GetIndexedTextByEnum(eMessages.btnKey7, iIndex)
            oDialog.btnKey8.Text = GetIndexedTextByEnum(eMessages.btnKey8, iIndex)
            oDialog.btnKey9.Text = GetIndexedTextByEnum(eMessages.btnKey9, iIndex)
            oDialog.btnKey10.Text = GetIndexedTextByEnum(eMessages.btnKey10, iIndex)
            oDialog.btnKey11.Text = GetIndexedTextByEnum(eMessages.btnKey11, iIndex)
            oDialog.btnKey12.Text = GetIndexedTextByEnum(eMessages.btnKey12, iIndex)

            iInputIndex = iIndex

        Catch

            Log.AppError("ChangeInputTexts")

        End Try
    End Sub

    ''' <summary>
    ''' Function keys act only while input is enabled. Their meaning comes from arrButtons, which
    ''' STARTUP sets to delete, clear, next page and previous page.
    ''' </summary>
    Private Sub OnBtnFunc_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        If Not oDialog.txtInput.Enabled Then Exit Sub
        Dim eBtn As eGuiButtons = GetButton(sender)
        Log.Debug("OnBtnFunc_Click: " & eBtn.ToString)

        Select Case CType(arrButtons(eBtn), eMessages)
            Case eMessages.btnDel

                If oDialog.txtInput.Text.Length > 0 Then
                    oDialog.txtInput.Text = Left(oDialog.txtInput.Text, oDialog.txtInput.Text.Length - 1)
                End If
                oDialog.txtInput.Focus()
            Case eMessages.btnClear
                oDialog.txtInput.Text = ""
                oDialog.txtInput.Focus()
            Case eMessages.btnInputFW
                ChangeInputTexts(iInputIndex + 1)
            Case eMessages.btnInputBW
                ChangeInputTexts(iInputIndex - 1)
            Case Else
                Log.Write("OnBtnFunc_Click unhandled button")
        End Select

    End Sub

    ''' <summary>
    ''' Resets the question area after an answer or a timeout: choice buttons disabled and
    ''' uncoloured, input cleared, message cleared. Runs on the form's thread.
    ''' </summary>
    Private Sub DisableIPOSButtons()

        oDialog.btnIPOS1.Enabled = False
        oDialog.btnIPOS1.BackColor = Color.Empty
        oDialog.btnIPOS2.Enabled = False
        oDialog.btnIPOS2.BackColor = Color.Empty
        oDialog.btnIPOS3.Enabled = False
        oDialog.btnIPOS3.BackColor = Color.Empty
        oDialog.btnIPOS4.Enabled = False
        oDialog.btnIPOS4.BackColor = Color.Empty
        oDialog.txtInput.Text = ""
        oDialog.txtInput.Enabled = False
        SetMessage("", eSetMessage.Normal, False)

    End Sub

    ''' <summary>
    ''' Enables input for a question, limited to iMax characters taken from the Input node's Length.
    ''' </summary>
    Private Sub SetTxtInput(ByVal iMax As Integer)
        Try
            oDialog.txtInput.Enabled = True
            oDialog.txtInput.Text = ""
            oDialog.txtInput.MaxLength = iMax
            oDialog.txtInput.Focus()
        Catch

            Log.AppError("SetTxtInput")

        End Try
    End Sub

    ''' <summary>
    ''' The state changes also use this to clear the message with the Normal colour.
    ''' </summary>
    Private Sub SetMessage(ByVal sMessage As String, ByVal eSet As eSetMessage, ByVal bInputFocus As Boolean)
        oDialog.lblMessage.Text = sMessage
        Select Case eSet
            Case eSetMessage.Normal
                oDialog.lblMessage.BackColor = Color.Empty
            Case eSetMessage.Forced
                oDialog.lblMessage.BackColor = Color.LightBlue
            Case eSetMessage._Error
                oDialog.lblMessage.BackColor = Color.Red
        End Select
        If bInputFocus = True Then
            oDialog.txtInput.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Runs on a pool thread that owns the dialog. ShowDialog runs the form's message loop here
    ''' until the form closes, and ClientDialog_Load publishes the form to oDialog.
    ''' </summary>
    Private Sub ThreadDialog(ByVal oData As Object)
        Dim oForm As ClientDialog

        Try

            If oDialog Is Nothing Then

                oStats.DialogStarted += 1
                Log.Write("ClientDialog Thread started " & oStats.DialogStarted)
                oForm = New ClientDialog()
                AddHandler oForm.Load, AddressOf ClientDialog_Load
                oForm.ShowDialog()
                Log.Write("ClientDialog Thread closed " & oStats.DialogStarted)

            End If

        Catch

            Log.AppError("ThreadDialog")

        Finally

            ' Cleared when this thread's window closes or fails, so the next command that needs
            ' the dialog starts a new one. A thread that found a window open leaves it.
            If oDialog Is oForm Then oDialog = Nothing

        End Try

    End Sub

    ''' <summary>
    ''' Pool-thread owner of the pop-up, in the same pattern as ThreadDialog. PopUp_Load publishes
    ''' the form.
    ''' </summary>
    Private Sub ThreadPopUp(ByVal oData As Object)
        Dim oForm As KioskPopUp

        Try

            If oPopUp Is Nothing Then

                oStats.PopUpStarted += 1
                Log.Write("PopUp Thread started " & oStats.PopUpStarted)
                oForm = New KioskPopUp()

                AddHandler oForm.Load, AddressOf PopUp_Load
                oForm.ShowDialog()
                Log.Write("PopUp Thread closed " & oStats.PopUpStarted)
                ' The pictures PopUp_Load loaded are released with the closed pop-up.
                For Each oPicture As Image In {oForm.BackgroundImage, oCancelPic, oCancelDisabledPic, oClosePic}
                    If Not oPicture Is Nothing Then oPicture.Dispose()
                Next

            End If

        Catch

            Log.AppError("ThreadPopUp")

        Finally

            ' Cleared when this thread's pop-up closes, so the next unattended command starts a
            ' new pop-up. A thread that found a pop-up open leaves it.
            If oPopUp Is oForm Then oPopUp = Nothing

        End Try

    End Sub


    ''' <summary>
    ''' Lays out the pop-up from the settings. With PopUp.bmp, the window takes the picture's size
    ''' at the top-left corner, and the label is placed by PopUpTop, Left, Width and Height. The
    ''' cancel picture needs both Cancel.bmp and CancelDisabled.bmp.
    ''' </summary>
    Private Sub PopUp_Load(sender As Object, e As EventArgs)
        Try

            Log.Warning("PopUp_Load")
            oPopUp = CType(sender, KioskPopUp)

            oPopUp.Text = sLongName
            oPopUp.lblDisplay.Text = ""
            oPopUp.lblDisplay.BackColor = Color.FromName(Setting.PopUpBackColor)
            oPopUp.BackColor = Color.FromName(Setting.PopUpFormBackColor)
            oPopUp.lblDisplay.ForeColor = Color.FromName(Setting.PopUpForeColor)
            oPopUp.lblDisplay.Font = New Font(Setting.PopUpFont, Setting.PopUpFontSize)

            If IO.File.Exists(AppDomain.CurrentDomain.BaseDirectory & "PopUp.bmp") Then

                Dim oPicture As Image = New Bitmap(AppDomain.CurrentDomain.BaseDirectory & "PopUp.bmp")

                oPopUp.lblDisplay.Top = Setting.PopUpTop
                oPopUp.lblDisplay.Left = Setting.PopUpLeft
                oPopUp.lblDisplay.Width = Setting.PopUpWidth
                oPopUp.lblDisplay.Height = Setting.PopUpHeight
                oPopUp.Location = New Point(0, 0)

                oPopUp.Width = oPicture.Width
                oPopUp.Height = oPicture.Height

                oPopUp.BackgroundImage = oPicture

                If IO.File.Exists(AppDomain.CurrentDomain.BaseDirectory & "Cancel.bmp") AndAlso IO.File.Exists(AppDomain.CurrentDomain.BaseDirectory & "CancelDisabled.bmp") Then

                    oCancelPic = New Bitmap(AppDomain.CurrentDomain.BaseDirectory & "Cancel.bmp")
                    oCancelDisabledPic = New Bitmap(AppDomain.CurrentDomain.BaseDirectory & "CancelDisabled.bmp")

                    oPicBox = New Windows.Forms.PictureBox
                    ' The cancel picture shares OnBtn_Click with the dialog buttons, and GetButton
                    ' maps it to slot 8.
                    AddHandler oPicBox.Click, AddressOf OnBtn_Click
                    oPicBox.Location = New Point(Setting.PopUpCancelLeft, Setting.PopUpCancelTop)
                    oPicBox.Name = "pbCancel"
                    oPicBox.TabStop = False
                    oPicBox.Enabled = True
                    oPicBox.Width = oCancelPic.Width
                    oPicBox.Height = oCancelPic.Height

                    oPopUp.Controls.Add(oPicBox)
                    oPicBox.Image = oCancelPic

                End If

                If IO.File.Exists(AppDomain.CurrentDomain.BaseDirectory & "Close.bmp") Then

                    oClosePic = New Bitmap(AppDomain.CurrentDomain.BaseDirectory & "Close.bmp")

                    oCloseBox = New Windows.Forms.PictureBox
                    AddHandler oCloseBox.Click, AddressOf ClosePopUp
                    ' The close picture takes the cancel spot when there is no cancel picture;
                    ' otherwise it sits above it with 5 pixels between. A 40-pixel-high picture
                    ' with PopUpCancelTop 621 goes to top 576.
                    If oCancelPic Is Nothing Then
                        oCloseBox.Location = New Point(Setting.PopUpCancelLeft, Setting.PopUpCancelTop)
                    Else
                        oCloseBox.Location = New Point(Setting.PopUpCancelLeft, Setting.PopUpCancelTop - oClosePic.Height - 5)
                    End If

                    oCloseBox.Name = "pbClose"
                    oCloseBox.TabStop = False
                    oCloseBox.Enabled = True
                    oCloseBox.Width = oClosePic.Width
                    oCloseBox.Height = oClosePic.Height

                    oPopUp.Controls.Add(oCloseBox)
                    oCloseBox.Image = oClosePic

                End If

            Else

                ' Without the background picture, the pop-up settings become the window bounds.
                oPopUp.Top = Setting.PopUpTop
                oPopUp.Left = Setting.PopUpLeft
                oPopUp.Width = Setting.PopUpWidth
                oPopUp.Height = Setting.PopUpHeight
                oPopUp.BackColor = Color.FromName(Setting.PopUpBackColor)

            End If

            If Setting.Unattended = True Then
                If Setting.UnattendedStartMinimized = True Then
                    oPopUp.WindowState = FormWindowState.Minimized
                End If
            End If

        Catch

            Log.AppError("PopUp_Load")

        End Try

    End Sub

    Private Sub ClosePopUp(sender As Object, e As EventArgs)
        oPopUp.Close()
    End Sub

    ''' <summary>
    ''' Runs on the dialog thread when the form loads. Setting oDialog here is what Command's wait
    ''' loop looks for, and STARTUP wires the click handlers once per window.
    ''' </summary>
    Private Sub ClientDialog_Load(ByVal sender As Object, ByVal e As System.EventArgs)
        Try

            Log.Write("ClientDialog_Load")
            oDialog = CType(sender, ClientDialog)

            SetFormState(FormState.STARTUP)

        Catch

            Log.AppError("Form1_Load")

        End Try

    End Sub

    Private Sub CloseDialog(ByVal sender As Object, ByVal e As System.EventArgs)

        oDialog.Close()

    End Sub

    ''' <summary>
    ''' Answers the open question. It builds a DialogRs document with the typed input, if any, and
    ''' the Id stored for the clicked choice, stores it as oDialogRsp and signals oWait. For the
    ''' Input button arrButtons holds Nothing, so SelectionId is empty.
    ''' </summary>
    Private Sub OnIPOSDialog_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            Dim eBtn As eGuiButtons = GetButton(sender)
            If Setting.DebugMode Then Log.Write("OnIPOSDialog_Click Button: " & eBtn.ToString)

            ' For example, 12 typed and a choice whose Id is A2 give a Data element with
            ' InputText="12" and SelectionId="A2". Both values are XML-escaped.
            Dim sPacket As String = "<?xml version=""1.0"" encoding=""utf-8"" ?>" & vbCrLf & "<DialogRs>" & vbCrLf & vbTab & "<Data " & GetInput() & " SelectionId=""" & System.Security.SecurityElement.Escape(CStr(arrButtons(eBtn))) & """  />" & vbCrLf & "</DialogRs>"

            ' Disabled before the signal, so the answered question's buttons can't be clicked
            ' again.
            DisableIPOSButtons()

            oDialogRsp = New MTMSResponse(MTMSStatus.Status_OK, GeneralConvert.String2Bytes(sPacket))

        Catch
            Log.Write("OnIPOSDialog_Click")
            oDialogRsp = New MTMSResponse(MTMSStatus.Status_TerminalBusy)
        Finally
            ' Signals in every case, so Command stops waiting even when building the reply failed.
            oWait.SetEvent()
        End Try

    End Sub

    ''' <summary>
    ''' Returns the InputText attribute text. It returns Nothing, which concatenates as empty, when
    ''' input is disabled or empty.
    ''' </summary>
    Private Function GetInput() As String

        If oDialog.txtInput.Enabled Then
            If oDialog.txtInput.Text <> "" Then
                Return "InputText=""" & System.Security.SecurityElement.Escape(oDialog.txtInput.Text) & """"
            End If
        End If

    End Function

    ''' <summary>
    ''' Calls itself again through Invoke when called off the form's thread.
    ''' </summary>
    Private Sub SetDisplayBackColor(ByVal oColor As Color)
        If oDialog.InvokeRequired Then
            Dim oArgs() As Object = {oColor}
            oDialog.Invoke(New DelSetDisplayBackColor(AddressOf SetDisplayBackColor), oArgs)
            Exit Sub
        End If
        oDialog.lblDisplay.BackColor = oColor
    End Sub

    ''' <summary>
    ''' Applies a state to the window and buttons on the form's thread, calling itself through
    ''' Invoke from other threads. Exceptions are logged and leave iFormState unchanged.
    ''' </summary>
    Private Sub SetFormState(ByVal eState As FormState)
        Try
            If oDialog.InvokeRequired Then
                Dim oArgs() As Object = {eState}
                oDialog.Invoke(New DelSetFormState(AddressOf SetFormState), oArgs)
                Exit Sub
            End If
            If Setting.DebugMode Then
                Log.Write("SetFormState " & eState.ToString)
            End If

            Select Case eState

                ' IDLE clears the texts, shows the waiting-for-POS info and releases the window.
                ' In attended mode the dialog minimizes when MinimizeInEnd is set. In unattended
                ' mode the pop-up shows its close picture and minimizes when MinimizeInEnd is set.
                Case FormState.IDLE

                    oDialog.lblDisplay.BackColor = Color.White
                    oDialog.lblDisplayInfo.BackColor = Color.Empty
                    SetMessage("", eSetMessage.Normal, False)
                    oDialog.txtInput.Text = ""
                    oDialog.lblDisplay.Text = ""
                    oDialog.lblMessage.Text = ""
                    oDialog.lblDisplayInfo.Text = ""
                    oDialog.lblDisplayInfo.Text = GetTextByEnum(eMessages.lblDisplayInfoWaitingForPOS)
                    DisableTxtInput()

                    If Setting.Unattended = False Then
                        If Not oDialog Is Nothing Then
                            If Setting.MinimizeInEnd = True Then
                                oDialog.WindowState = FormWindowState.Minimized
                            End If
                            oDialog.TopMost = False
                        End If
                    Else
                        If Not Me.oPopUp Is Nothing Then
                            If Not Me.oCloseBox Is Nothing Then
                                Me.oCloseBox.Visible = True
                            End If

                            Me.oPopUp.lblDisplay.Text = ""
                            Me.oPopUp.TopMost = False

                            If Setting.MinimizeInEnd = True Then
                                Me.oPopUp.WindowState = FormWindowState.Minimized
                            End If

                        End If
                    End If

                ' INPUT brings the dialog to the top only in attended mode with UsePopUp set. It
                ' removes the title-bar control box and clears input; ListShow then enables what
                ' the request needs.
                Case FormState.INPUT
                    If Setting.Unattended = False Then
                        If Setting.UsePopUp = True Then
                            If Setting.Maximized = True Then
                                oDialog.WindowState = FormWindowState.Maximized
                            End If
                            oDialog.TopMost = True
                        End If
                    End If

                    oDialog.ControlBox = False

                    SetMessage("", eSetMessage.Normal, False)
                    DisableTxtInput()

                ' STARTUP runs once per window, from ClientDialog_Load. It wires the click
                ' handlers and sets the function-key meanings used by OnBtnFunc_Click; running it
                ' again would add every handler twice.
                Case FormState.STARTUP

                    AddHandler oDialog.btnIPOS1.Click, AddressOf OnIPOSDialog_Click
                    AddHandler oDialog.btnIPOS2.Click, AddressOf OnIPOSDialog_Click
                    AddHandler oDialog.btnIPOS3.Click, AddressOf OnIPOSDialog_Click
                    AddHandler oDialog.btnIPOS4.Click, AddressOf OnIPOSDialog_Click

                    AddHandler oDialog.btn1.Click, AddressOf OnBtn_Click
                    AddHandler oDialog.btn2.Click, AddressOf OnBtn_Click
                    AddHandler oDialog.btn3.Click, AddressOf OnBtn_Click
                    AddHandler oDialog.btn4.Click, AddressOf OnBtn_Click
                    AddHandler oDialog.btn5.Click, AddressOf OnBtn_Click
                    AddHandler oDialog.btn6.Click, AddressOf OnBtn_Click
                    AddHandler oDialog.btn7.Click, AddressOf OnBtn_Click
                    AddHandler oDialog.btn8.Click, AddressOf OnBtn_Click

                    AddHandler oDialog.btnKey1.Click, AddressOf OnBtnKey_Click
                    AddHandler oDialog.btnKey2.Click, AddressOf OnBtnKey_Click
                    AddHandler oDialog.btnKey3.Click, AddressOf OnBtnKey_Click
                    AddHandler oDialog.btnKey4.Click, AddressOf OnBtnKey_Click
                    AddHandler oDialog.btnKey5.Click, AddressOf OnBtnKey_Click
                    AddHandler oDialog.btnKey6.Click, AddressOf OnBtnKey_Click
                    AddHandler oDialog.btnKey7.Click, AddressOf OnBtnKey_Click
                    AddHandler oDialog.btnKey8.Click, AddressOf OnBtnKey_Click
                    AddHandler oDialog.btnKey9.Click, AddressOf OnBtnKey_Click
                    AddHandler oDialog.btnKey10.Click, AddressOf OnBtnKey_Click
                    AddHandler oDialog.btnKey11.Click, AddressOf OnBtnKey_Click
                    AddHandler oDialog.btnKey12.Click, AddressOf OnBtnKey_Click

                    AddHandler oDialog.BtnFunc1.Click, AddressOf OnBtnFunc_Click
                    AddHandler oDialog.BtnFunc2.Click, AddressOf OnBtnFunc_Click
                    AddHandler oDialog.BtnFunc3.Click, AddressOf OnBtnFunc_Click
                    AddHandler oDialog.BtnFunc4.Click, AddressOf OnBtnFunc_Click

                    oDialog.BtnFunc1.Text = GetTextByEnum(eMessages.btnDel)
                    arrButtons(eGuiButtons.Func1) = eMessages.btnDel
                    oDialog.BtnFunc2.Text = GetTextByEnum(eMessages.btnClear)
                    arrButtons(eGuiButtons.Func2) = eMessages.btnClear
                    oDialog.BtnFunc3.Text = GetTextByEnum(eMessages.btnInputFW)
                    arrButtons(eGuiButtons.Func3) = eMessages.btnInputFW
                    oDialog.BtnFunc4.Text = GetTextByEnum(eMessages.btnInputBW)
                    arrButtons(eGuiButtons.Func4) = eMessages.btnInputBW

                    oDialog.lblDisplay.Text = ""
                    SetMessage("", eSetMessage.Normal, False)
                    ' Key captions start at page 1.
                    ChangeInputTexts(1)
                    oDialog.lblDisplay.BackColor = Color.White
                    oDialog.lblDisplayInfo.Text = GetTextByEnum(eMessages.lblDisplayInfoIDLE)
                    oDialog.lblDisplayInfo.BackColor = Color.Empty
                    SetMessage("", eSetMessage.Normal, False)
                    oDialog.txtInput.Text = ""
                    DisableTxtInput()

                    oDialog.Text = "Application GUI"
                    If Setting.Unattended = True Then
                        If Setting.UnattendedStartMinimized Then
                            oDialog.WindowState = FormWindowState.Minimized
                        End If
                    End If

                    ' Maximized is applied after the unattended minimize, so with both set the
                    ' window ends maximized.
                    If Setting.Maximized = True Then
                        oDialog.WindowState = FormWindowState.Maximized
                    End If

                    ' Centres the display panel now and again on every later resize.
                    SetFormControls(oDialog.Width, oDialog.Height)

                    AddHandler oDialog.Resize, AddressOf ClientDialog_Resize

                ' TRANSACTION shows the window. In attended mode the dialog is raised by turning
                ' TopMost on and then off. In unattended mode the pop-up stays topmost, its cancel
                ' picture is enabled again, and the close picture is hidden.
                Case FormState.TRANSACTION
                    oDialog.ControlBox = True
                    oDialog.lblDisplayInfo.Text = GetTextByEnum(eMessages.lblDisplayInfoTransaction)
                    oDialog.lblDisplayInfo.BackColor = Color.LightGreen
                    SetMessage("", eSetMessage.Normal, False)
                    oDialog.txtInput.Text = ""
                    DisableTxtInput()

                    If Setting.Unattended = False Then
                        If Not oDialog Is Nothing Then
                            If Setting.Maximized = True Then
                                oDialog.WindowState = FormWindowState.Maximized
                            Else
                                oDialog.WindowState = FormWindowState.Normal
                            End If

                            ' Bring the form to the front
                            oDialog.TopMost = True

                            ' Remove the topmost style from the form
                            oDialog.TopMost = False
                        End If

                    Else
                        If Not Me.oPopUp Is Nothing Then

                            If Setting.Maximized = True Then
                                Me.oPopUp.WindowState = FormWindowState.Maximized
                            Else
                                Me.oPopUp.WindowState = FormWindowState.Normal
                            End If

                            If Not Me.oPicBox Is Nothing Then
                                If Me.oPicBox.Enabled = False Then
                                    Me.oPicBox.Image = Me.oCancelPic
                                    Me.oPicBox.Enabled = True
                                End If
                            End If

                            If Not Me.oCloseBox Is Nothing Then
                                Me.oCloseBox.Visible = False
                            End If

                            Me.oPopUp.TopMost = True

                        End If
                    End If

                Case FormState.MAXIMIZED

                    oDialog.WindowState = FormWindowState.Maximized

                Case FormState.MINIMIZED

                    oDialog.WindowState = FormWindowState.Minimized

                Case FormState.HIDDEN

                    oDialog.TopMost = False

            End Select

            ' Button texts and enabling follow the new state for btn1 to btn8. Slot 8, the pop-up
            ' picture, is not handled here.
            SetBtn(oDialog.btn1, 0, eState)
            SetBtn(oDialog.btn2, 1, eState)
            SetBtn(oDialog.btn3, 2, eState)
            SetBtn(oDialog.btn4, 3, eState)
            SetBtn(oDialog.btn5, 4, eState)
            SetBtn(oDialog.btn6, 5, eState)
            SetBtn(oDialog.btn7, 6, eState)
            SetBtn(oDialog.btn8, 7, eState)

            ' Stored only after the buttons are updated. A failure earlier in this method leaves
            ' the previous state recorded. MAXIMIZED, MINIMIZED and HIDDEN only change the window
            ' and choose no Exec, so they are not recorded.
            If eState < FormState.MAXIMIZED Then iFormState = eState

        Catch

            Log.AppError("UpdateForm")

        End Try

    End Sub

    ''' <summary>
    ''' When the slot has an Exec for the state, enables the button and shows that Exec's label;
    ''' otherwise disables it. An empty slot or a window-only state leaves the button as it was.
    ''' </summary>
    Private Function SetBtn(ByVal oButton As Button, ByVal iIndex As Integer, ByVal eState As FormState)

        If Not Me.arrBtn(iIndex) Is Nothing Then

            Select Case eState

                Case FormState.IDLE

                    If Not Me.arrBtn(iIndex).ExecIdle Is Nothing Then
                        oButton.Enabled = True
                        oButton.Text = GetTextByEnum(Me.arrBtn(iIndex).ExecIdle.MsgID)
                    Else
                        oButton.Enabled = False
                    End If

                Case FormState.STARTUP
                    If Not Me.arrBtn(iIndex).ExecStart Is Nothing Then
                        oButton.Enabled = True
                        oButton.Text = GetTextByEnum(Me.arrBtn(iIndex).ExecStart.MsgID)
                    Else
                        oButton.Enabled = False
                    End If

                Case FormState.TRANSACTION
                    If Not Me.arrBtn(iIndex).ExecTrans Is Nothing Then
                        oButton.Enabled = True
                        oButton.Text = GetTextByEnum(Me.arrBtn(iIndex).ExecTrans.MsgID)
                    Else
                        oButton.Enabled = False
                    End If

                Case FormState.INPUT
                    If Not Me.arrBtn(iIndex).ExecInput Is Nothing Then
                        oButton.Enabled = True
                        oButton.Text = GetTextByEnum(Me.arrBtn(iIndex).ExecInput.MsgID)
                    Else
                        oButton.Enabled = False
                    End If

            End Select
        End If

    End Function

    Private Sub ClientDialog_Resize(ByVal sender As Object, ByVal e As System.EventArgs)
        SetFormControls(oDialog.Width, oDialog.Height)
    End Sub

    ''' <summary>
    ''' Centres the display panel horizontally when the window is wider. For example, width 1025 and
    ''' panel 800 give 225 / 2 = 112.5, which converts to 112 under VB's round-half-to-even.
    ''' </summary>
    Private Sub SetFormControls(ByVal iWidth As Integer, ByVal iHeight As Integer)

        Try
            If iWidth > oDialog.pnlDisplay.Width Then
                oDialog.pnlDisplay.Left = (iWidth - oDialog.pnlDisplay.Width) / 2
            End If

        Catch

            Log.AppError("SetFormControls")

        End Try
    End Sub

    ''' <summary>
    ''' Version compared with the ApplicationVersion attribute of Language.xml. It takes the three
    ''' characters after Version=, appends "0" and removes the dots, so a single-digit major.minor
    ''' x.y gives "xy0".
    ''' </summary>
    Private Function GetAssemplyVersion() As String

        Try
            Dim sVersion As String = Mid(System.Reflection.Assembly.GetExecutingAssembly.FullName, InStr(System.Reflection.Assembly.GetExecutingAssembly.FullName, "Version=") + 8, 3) & "0"

            Return Replace(sVersion, ".", "")
        Catch

            Log.AppError("GetAssemplyVersion")
            Return ""

        End Try
    End Function

    ''' <summary>
    ''' Falls back to the enum's name, or to the bare number for IDs outside eMessages, so a missing
    ''' translation shows as an identifier.
    ''' </summary>
    Private Function GetTextByEnum(ByVal eMsg As eMessages) As String
        Try
            Dim oItem As Message = GetMessageByID(eMsg)

            If oItem Is Nothing Then
                Return eMsg.ToString
            End If

            Return oItem.Value
        Catch
            Log.AppError("GetTextByEnum")
            Return ""
        End Try

    End Function


    ''' <summary>
    ''' Returns the iIndex-th piece of the message. CutString with ";" is called once per step, and
    ''' the last result is returned. If the string is empty at the start of a step, the result is
    ''' empty text. An index of 0 or less runs no step and returns no text.
    ''' </summary>
    Private Function GetIndexedTextByEnum(ByVal eMsg As eMessages, ByVal iIndex As Integer) As String
        Try
            Dim oItem As Message = GetMessageByID(eMsg)
            If oItem Is Nothing Then
                Return eMsg.ToString
            End If

            Dim sStr As String = oItem.Value

            For i As Integer = 1 To iIndex
                If sStr.Length = 0 Then Return ""
                GetIndexedTextByEnum = GeneralConvert.CutString(sStr, ";")
            Next

        Catch
            Log.AppError("GetTextByEnum")
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Linear search of the loaded messages, where the first message with the ID wins. Misses are
    ''' logged.
    ''' </summary>
    Private Function GetMessageByID(ByVal ID As Integer) As Message
        Try

            If arrMessages Is Nothing Then
                Return Nothing
            End If

            For Each oItem As Message In arrMessages
                If ID = oItem.ID Then
                    Return oItem
                End If
            Next

            Log.Write("Message ID " & ID & " not found.")
            Return Nothing
        Catch
            Log.AppError("GetMessageByID")
            Return Nothing
        End Try
    End Function

    Public Delegate Function dListShow() As Integer

    ''' <summary>
    ''' Runs on the form's thread through Invoke. It shows the question text and sets up the input
    ''' box and up to four choice buttons from oDialogCmd, then returns the timeout in ms. Any
    ''' failure returns 0 (Nothing), which Command reports as TerminalBusy.
    ''' </summary>
    Private Function ListShow() As Integer

        Try

            Dim oNode As XmlNode
            Dim oDocument As New XmlDocument
            Try
                oDocument.LoadXml(GeneralConvert.Bytes2String(oDialogCmd.Data))
            Catch
                Log.Write("Failed to load dialog message")
                Return Nothing
            End Try

            oNode = oDocument.Item("DialogRq")
            If Not oNode Is Nothing Then
                oNode = oNode.Item("Data")
            End If

            If oNode Is Nothing Then
                Log.Write("DialogRq/Data node not found")
                Return Nothing
            End If

            Dim sDisplayText As String
            Dim iMsgIDIndex As Integer

            ' DisplayText may be plain text, "msgid:<n>", or "msgid:<n>name:<text>". For
            ' "msgid:24name:Foo", sDisplayText becomes "24name:Foo" and "name:" is found at
            ' position 3. The label then shows message 24, a space, and the last 10 - (3 + 4) = 3
            ' characters, "Foo".
            If LCase(Left(oNode.Attributes("DisplayText").Value, 6)) = "msgid:" Then
                sDisplayText = Right(oNode.Attributes("DisplayText").Value, Len(oNode.Attributes("DisplayText").Value) - 6)
                iMsgIDIndex = InStr(sDisplayText, "name:")
                If iMsgIDIndex = 0 Then
                    If IsNumeric(sDisplayText) Then
                        oDialog.lblDisplay.Text = GetTextByEnum(CInt(sDisplayText))
                        sDisplayText = GetTextByEnum(CInt(sDisplayText))
                    End If
                Else
                    If IsNumeric(Left(sDisplayText, iMsgIDIndex - 1)) Then
                        oDialog.lblDisplay.Text = GetTextByEnum(CInt(Left(sDisplayText, iMsgIDIndex - 1))) & " " & Right(sDisplayText, Len(sDisplayText) - (iMsgIDIndex + 4))
                        sDisplayText = GetTextByEnum(CInt(Left(sDisplayText, iMsgIDIndex - 1))) & " " & Right(sDisplayText, Len(sDisplayText) - (iMsgIDIndex + 4))
                    End If
                End If
            Else
                oDialog.lblDisplay.Text = oNode.Attributes("DisplayText").Value
                sDisplayText = oNode.Attributes("DisplayText").Value
            End If

            Dim iTimeOut As Integer
            ' Timeout in milliseconds. Without the attribute, UITimeout applies, 60000 by default.
            If oNode.Attributes("Timeout") Is Nothing Then
                iTimeOut = Setting.UITimeout
            Else
                iTimeOut = CInt(oNode.Attributes("Timeout").Value)
            End If

            Dim oBtn As Button
            Dim iBtn As Integer = 0
            Dim iNRSelections As Integer = 0

            ' Children are read in document order. Input makes btnIPOS1 a confirm button carrying
            ' the question text. Selections fill btnIPOS1 to btnIPOS4 in order, so a Selection
            ' after an Input takes over btnIPOS1.
            For Each oNode In oNode.ChildNodes
                Select Case oNode.Name
                    Case "Input"
                        SetTxtInput(CInt(oNode.Attributes("Length").Value))
                        oBtn = oDialog.btnIPOS1
                        iBtn = eGuiButtons.IPOS1
                        arrButtons(iBtn) = Nothing
                        oBtn.Text = sDisplayText
                        oBtn.Enabled = True
                    Case "Selection"
                        iNRSelections = iNRSelections + 1
                        Select Case iNRSelections
                            Case 1
                                oBtn = oDialog.btnIPOS1
                                iBtn = eGuiButtons.IPOS1
                            Case 2
                                oBtn = oDialog.btnIPOS2
                                iBtn = eGuiButtons.IPOS2
                            Case 3
                                oBtn = oDialog.btnIPOS3
                                iBtn = eGuiButtons.IPOS3
                            Case 4
                                oBtn = oDialog.btnIPOS4
                                iBtn = eGuiButtons.IPOS4
                            ' Selections past the fourth are logged and skipped.
                            Case Else
                                Log.Write("Unhandled button number: " & iBtn)
                                Continue For
                        End Select
                        Dim sId As String = oNode.Attributes("Id").Value
                        Dim sText As String = oNode.Attributes("Text").Value

                        ' The upper-cased text is matched against Setting.Yes, Setting.No and the
                        ' fixed words to colour the choice. Anything else is light blue.
                        Select Case UCase(sText)

                            Case Setting.Yes, "YES", "OK", "JA", "KYLLÄ", "TRUE"
                                oBtn.BackColor = Color.LightGreen

                            Case Setting.No, "NO", "NOK", "NEJ", "EI", "FALSE"
                                oBtn.BackColor = Color.LightPink

                            Case Else
                                oBtn.BackColor = Color.LightBlue

                        End Select
                        oBtn.Text = sText
                        oBtn.Enabled = True
                        ' This Id is what OnIPOSDialog_Click returns as SelectionId.
                        arrButtons(iBtn) = sId
                    Case Else
                        Log.Write("ListShow: Unknown node " & oNode.Name)
                End Select
            Next

            Return iTimeOut

        Catch ex As Exception

            Log.AppError("ListShow")
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Shows the DisplayText of the current request as it is, without the msgid handling that
    ''' ListShow does. Runs on the form's thread.
    ''' </summary>
    Private Sub DialogShow(ByVal sender As Object, ByVal e As System.EventArgs)

        Try

            Dim oNode As XmlNode
            Dim oDocument As New XmlDocument

            Try
                oDocument.LoadXml(GeneralConvert.Bytes2String(oDialogCmd.Data))
            Catch
                Log.Write("Failed to load dialog message")
                Exit Sub
            End Try

            oNode = oDocument.Item("DialogRq")
            If Not oNode Is Nothing Then
                oNode = oNode.Item("Data")
            End If

            If oNode Is Nothing Then
                Log.Write("DialogRq/Data node not found")
                Exit Sub
            End If

            Me.oDialog.lblDisplay.Text = oNode.Attributes("DisplayText").Value

        Catch ex As Exception
            Log.AppError("DialogShow")
        End Try

    End Sub

    ''' <summary>
    ''' Mirrors the dialog's display text on the pop-up, so it must run after DialogShow. Refresh
    ''' redraws the pop-up at once.
    ''' </summary>
    Private Sub PopUpShow(ByVal sender As Object, ByVal e As System.EventArgs)
        Try

            oPopUp.lblDisplay.Text = oDialog.lblDisplay.Text
            oPopUp.Refresh()

        Catch ex As Exception
            Log.AppError("PopUpShow")
        End Try
    End Sub

End Class
