Imports System.IO
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Windows.Forms
Imports System.Xml
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The server stand-in as MTMSServer.xml sets it up, with settings added to its applications
''' before they start; a fresh application data folder each time.
''' </summary>
Public Class Host
    Implements IDisposable

    ''' <summary>
    ''' MTMSServer.xml is read from here, TestServer.xml is written here, and the ApplicationData_*
    ''' folders live here.
    ''' </summary>
    Public Shared ReadOnly Base As String = AppDomain.CurrentDomain.BaseDirectory
    ''' <summary>
    ''' All server output lands here through a synchronized wrapper, and the Log property reads it
    ''' back.
    ''' </summary>
    Private ReadOnly oLog As New StringWriter
    Public ReadOnly Server As MTMSServer.Server

    ''' <summary>
    ''' Each settings string is "Name=Value" pairs joined by ";". Empty entries are skipped, the
    ''' name is the text before the first "=", and the value is everything after it, so a value may
    ''' hold "=". For example, "Unattended=True;UsePopUp=True" sets two attributes.
    ''' </summary>
    Public Sub New(Optional ByVal sEcr As String = "", Optional ByVal sGui As String = "", Optional ByVal sTerminal As String = "", Optional ByVal bKeepData As Boolean = False)
        If Not bKeepData Then
            ' Unless bKeepData is set, every application data folder is removed, so each test
            ' starts with no saved data.
            For Each sDir As String In Directory.GetDirectories(Base, "ApplicationData_*")
                Directory.Delete(sDir, True)
            Next
        End If
        Dim oDocument As New XmlDocument
        oDocument.Load(Path.Combine(Base, "MTMSServer.xml"))
        For Each oItem In {New KeyValuePair(Of String, String)("20900", sEcr), New KeyValuePair(Of String, String)("20903", sGui), New KeyValuePair(Of String, String)("20902", sTerminal)}
            ' The Application with this ID must have a Settings element, or SetAttribute fails on
            ' Nothing for a non-empty settings string.
            Dim oSettings As XmlElement = oDocument.SelectSingleNode("//Application[@ApplicationID='" & oItem.Key & "']/Settings")
            For Each sPair As String In oItem.Value.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
                oSettings.SetAttribute(sPair.Split("="c)(0), sPair.Substring(sPair.IndexOf("="c) + 1))
            Next
        Next
        Dim sConfig As String = Path.Combine(Base, "TestServer.xml")
        ' The changed copy goes to TestServer.xml, so MTMSServer.xml stays as it was for the next
        ' Host.
        oDocument.Save(sConfig)
        Server = New MTMSServer.Server(sConfig, TextWriter.Synchronized(oLog))
        ' The shared helpers reach the server through oCurrent, so only the newest Host can be
        ' inspected. Tests run one at a time because of the assembly attribute.
        oCurrent = Me
        Server.Start()
    End Sub

    Public ReadOnly Property Log() As String
        Get
            SyncLock oLog
                Return oLog.ToString
            End SyncLock
        End Get
    End Property

    Public Function Run(ByVal sLine As String) As String
        Return Server.Execute(sLine)
    End Function

    Public Function RunAsync(ByVal sLine As String) As Task(Of String)
        ' Execute runs on a pool thread, which suits commands that wait on a click.
        Return Task.Run(Function() Server.Execute(sLine))
    End Function

    ''' <summary>
    ''' The condition is checked first, then every 50 ms until iTimeout milliseconds (10 s by
    ''' default) have passed.
    ''' </summary>
    Public Shared Sub WaitFor(ByVal oCondition As Func(Of Boolean), Optional ByVal iTimeout As Integer = 10000)
        Dim dEnd As DateTime = Now.AddMilliseconds(iTimeout)
        While Not oCondition()
            If Now > dEnd Then Throw New TimeoutException("condition not met")
            Thread.Sleep(50)
        End While
    End Sub

    Private Shared oCurrent As Host

    ''' <summary>
    ''' The GUI application's open window: its dialog or its pop-up.
    ''' </summary>
    Public Shared Function Window(ByVal sName As String) As Form
        Dim oGui As Object = oCurrent.Server.Find(20903)
        ' The window is read by reflection from the 20903 object: "ClientDialog" reads _oDialog,
        ' and any other name reads oPopUp.
        Return oGui.GetType.GetField(If(sName = "ClientDialog", "_oDialog", "oPopUp"), Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(oGui)
    End Function

    ''' <summary>
    ''' A control of the open window, read on the window's own thread.
    ''' </summary>
    Public Shared Function UI(Of T)(ByVal oRead As Func(Of Form, T), Optional ByVal sWindow As String = "ClientDialog") As T
        Dim oForm As Form = Window(sWindow)
        ' With no window the result is the default of T, so Enabled reads False and Text reads
        ' Nothing.
        If oForm Is Nothing Then Return Nothing
        ' Invoke runs the read on the form's thread and blocks until it returns.
        Return CType(oForm.Invoke(Function() oRead(oForm)), T)
    End Function

    Public Shared Function Ctl(ByVal oForm As Form, ByVal sName As String) As Control
        ' The search goes through all nested controls and takes the first match. A missing name
        ' throws.
        Return oForm.Controls.Find(sName, True)(0)
    End Function

    Public Shared Function Text(ByVal sName As String) As String
        Return UI(Function(f) Ctl(f, sName).Text)
    End Function

    Public Shared Function Enabled(ByVal sName As String) As Boolean
        Return UI(Function(f) Ctl(f, sName).Enabled)
    End Function

    ''' <summary>
    ''' Clicks as the clerk does, on the window's thread: a disabled button does nothing.
    ''' </summary>
    Public Shared Sub Click(ByVal sName As String, Optional ByVal sWindow As String = "ClientDialog")
        Dim oForm As Form = Window(sWindow)
        ' BeginInvoke returns before the click runs, and Enabled is checked on the UI thread at
        ' that moment. OnClick is protected, so reflection calls it.
        oForm.BeginInvoke(Sub()
                              Dim oControl As Control = Ctl(oForm, sName)
                              If oControl.Enabled Then GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(oControl, {EventArgs.Empty})
                          End Sub)
    End Sub

    ''' <summary>
    ''' Waits for the question's first choice and clicks the one given.
    ''' </summary>
    Public Shared Sub Answer(ByVal sButton As String)
        WaitFor(Function() Window("ClientDialog") IsNot Nothing AndAlso Enabled("btnIPOS1"))
        Click(sButton)
    End Sub

    Private bStopped As Boolean

    ''' <summary>
    ''' Stops the server once and waits for its windows to close.
    ''' </summary>
    Public Sub [Stop]()
        ' bStopped lets an explicit Stop and the later Dispose both run safely, stopping the
        ' server only once.
        If bStopped Then Exit Sub
        bStopped = True
        Server.Stop()
        Try
            WaitFor(Function() Window("ClientDialog") Is Nothing AndAlso Window("KioskPopUp") Is Nothing)
        Catch ex As TimeoutException
            ' The timeout is thrown again with the whole server log as its message, to show why
            ' the windows stayed open.
            Throw New TimeoutException(Log, ex)
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        [Stop]()
    End Sub

End Class

''' <summary>
''' Pieces of the POS and dialog messages that the tests send.
''' </summary>
Public Module Messages

    Public Function StartRequest(ByVal sReceipt As String, ByVal sAmount As String, ByVal sCode As String, Optional ByVal sMore As String = "") As String
        ' The request goes to 20900 as command 1 with PosSequenceNumber 7. sMore is inserted raw
        ' as extra attributes.
        Return "20900 1 <xLiteRq Cmd=""Start"" PosSequenceNumber=""7""><PosData ReceiptId=""" & sReceipt & """ Amount=""" & sAmount & """ TransactionCode=""" & sCode & """ " & sMore & " /></xLiteRq>"
    End Function

    Public Function Question(ByVal sText As String, ByVal sTimeout As String, ByVal sChildren As String) As String
        ' sChildren goes inside Data unchanged, so it carries the Selection or Input elements.
        Return "20903 1002 <DialogRq><Data DisplayText=""" & sText & """ Timeout=""" & sTimeout & """>" & sChildren & "</Data></DialogRq>"
    End Function

    Public Function BonusCard(ByVal sApp As String, ByVal sIssuer As String, ByVal sName As String) As String
        ' The BAN is "BAN" followed by the issuer, so issuer "4" gives "BAN4".
        Return sApp & " 261 <BonusRq><Data IssuerId=""" & sIssuer & """ BAN=""BAN" & sIssuer & """ UsageName=""" & sName & """ /></BonusRq>"
    End Function

    ''' <summary>
    ''' Waits for the question with this text and clicks the choice given.
    ''' </summary>
    Public Sub AnswerTo(ByVal sText As String, ByVal sButton As String)
        ' Matching lblDisplay to the text keeps this from answering an earlier question that is
        ' still on screen.
        Host.WaitFor(Function() Host.Window("ClientDialog") IsNot Nothing AndAlso Host.Text("lblDisplay") = sText AndAlso Host.Enabled("btnIPOS1"))
        Host.Click(sButton)
    End Sub

End Module
