' Stand-in for the MTMS server, the host program that loads the applications: it starts them
' from MTMSServer.xml, routes the commands they send each other, runs their scheduled jobs and
' takes POS commands from a console.
Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports System.Xml
Imports Velvero.MTMSInterface
Imports Velvero.MTMSTools

Public Class Server

    Private ReadOnly arrApps As New List(Of IApplication)
    Private ReadOnly arrJobs As New List(Of KeyValuePair(Of ISchedulerClient, ISchedulerJob))
    Private ReadOnly oLog As TextWriter
    Private ReadOnly iSchedulerInterval As Integer
    Private lConnection As Long
    Private oScheduler As Timer

    ''' <summary>
    ''' Loads the applications that the configuration lists, in its order, and hands each its id,
    ''' the log, its settings and its references.
    ''' </summary>
    Public Sub New(ByVal sConfig As String, ByVal oLog As TextWriter)
        Me.oLog = oLog
        Dim oDocument As New XmlDocument
        oDocument.Load(sConfig)
        Dim oRoot As XmlElement = oDocument.DocumentElement
        iSchedulerInterval = If(oRoot.HasAttribute("SchedulerInterval"), CInt(oRoot.GetAttribute("SchedulerInterval")), 60)
        Dim sFolder As String = Path.GetDirectoryName(Path.GetFullPath(sConfig))
        Dim arrNodes As XmlNodeList = oRoot.SelectNodes("Application")

        For Each oNode As XmlElement In arrNodes
            Dim oAssembly As Assembly = If(oNode.HasAttribute("DLL"), Assembly.LoadFrom(Path.Combine(sFolder, oNode.GetAttribute("DLL"))), Assembly.GetExecutingAssembly)
            Dim oApp As IApplication = CType(oAssembly.CreateInstance(oNode.GetAttribute("Class")), IApplication)
            If oApp Is Nothing Then Throw New TypeLoadException("Application class not found: " & oNode.GetAttribute("Class"))
            oApp.ApplicationID = CInt(oNode.GetAttribute("ApplicationID"))
            AddHandler oApp.CommandRedirect, AddressOf Redirect
            If TypeOf oApp Is ISchedulerClient Then
                Dim oClient As ISchedulerClient = oApp
                AddHandler oClient.ScheduleJob, Sub(oJob As ISchedulerJob)
                                                    SyncLock arrJobs
                                                        arrJobs.Add(New KeyValuePair(Of ISchedulerClient, ISchedulerJob)(oClient, oJob))
                                                    End SyncLock
                                                End Sub
            End If
            Dim oSettings As ISettings = SettingsOf(oApp)
            If oSettings IsNot Nothing Then
                oSettings.Write("log", CObj(oLog))
                If oNode.Item("Settings") IsNot Nothing Then oSettings.ReadXML(oNode.Item("Settings"))
            End If
            arrApps.Add(oApp)
        Next

        For i As Integer = 0 To arrNodes.Count - 1
            For Each oRef As XmlElement In arrNodes(i).SelectNodes("Reference")
                SettingsOf(arrApps(i)).Write(oRef.GetAttribute("Name"), CObj(Find(CInt(oRef.GetAttribute("ApplicationID")))))
            Next
        Next
    End Sub

    Public Shared Function SettingsOf(ByVal oApp As Object) As ISettings
        If TypeOf oApp Is ISettingsProvider Then Return CType(oApp, ISettingsProvider).Settings
        Return Nothing
    End Function

    Public Function Find(ByVal iAppID As Integer) As IApplication
        Return arrApps.Find(Function(o) o.ApplicationID = iAppID)
    End Function

    Public Sub Start()
        For Each oApp As IApplication In arrApps
            oApp.ServerStart()
        Next
        oScheduler = New Timer(Sub() RunScheduler(Now), Nothing, iSchedulerInterval * 1000, iSchedulerInterval * 1000)
    End Sub

    Public Sub [Stop]()
        If oScheduler IsNot Nothing Then oScheduler.Dispose()
        For Each oApp As IApplication In arrApps
            oApp.ServerStop()
        Next
    End Sub

    ''' <summary>
    ''' Asks each scheduler client for its jobs, then runs the jobs whose time has come by dNow.
    ''' </summary>
    Public Sub RunScheduler(ByVal dNow As DateTime)
        For Each oApp As IApplication In arrApps
            If TypeOf oApp Is ISchedulerClient Then CType(oApp, ISchedulerClient).RequestJobs(dNow.AddSeconds(iSchedulerInterval))
        Next
        Dim arrDue As List(Of KeyValuePair(Of ISchedulerClient, ISchedulerJob))
        SyncLock arrJobs
            arrDue = arrJobs.FindAll(Function(o) o.Value.JobTime <= dNow)
            arrJobs.RemoveAll(Function(o) arrDue.Contains(o))
        End SyncLock
        For Each oItem As KeyValuePair(Of ISchedulerClient, ISchedulerJob) In arrDue
            Dim oJob As ISchedulerJob = oItem.Value
            oLog.WriteLine("Server: job " & oJob.JobID & " -> " & oItem.Key.ExecuteJob(oJob))
        Next
    End Sub

    ''' <summary>
    ''' Application 0 is the server itself: 20002 marks the sender's installation done.
    ''' </summary>
    Private Sub Redirect(ByVal iAppType As Integer, ByVal iAppIDFrom As Integer, ByVal lConnectionID As Long, ByRef oCommand As IMTMSCommand, ByRef oResponse As IMTMSResponse)
        Dim oApp As IApplication = Find(iAppType)
        If iAppType = 0 Then
            If oCommand.Command = 20002 AndAlso SettingsOf(Find(iAppIDFrom)) IsNot Nothing Then
                SettingsOf(Find(iAppIDFrom)).Write("InstallationDone", CObj(True))
                oResponse = MTMSResponse.Status_OK
            Else
                oResponse = MTMSResponse.Status_UnknownCommand
            End If
        ElseIf oApp Is Nothing Then
            oResponse = MTMSResponse.Status_NotAvailable
        Else
            oResponse = oApp.Command(lConnectionID, oCommand)
        End If
        oLog.WriteLine("Server: " & iAppIDFrom & " -> " & iAppType & " command " & oCommand.Command & " -> " & oResponse.StatusName)
    End Sub

    ''' <summary>
    ''' One console line: "APPID COMMAND [DATA]" as a POS connection of its own, or get, set,
    ''' list and stats. DATA is text, @file for a file's bytes or hex:0011AA for bytes.
    ''' </summary>
    Public Function Execute(ByVal sLine As String) As String
        Dim arrWords As String() = sLine.Trim.Split(New Char() {" "c}, 3, StringSplitOptions.RemoveEmptyEntries)
        If arrWords.Length = 0 Then Return ""
        Try
            Select Case LCase(arrWords(0))
                Case "get"
                    Return CStr(SettingsOf(Find(CInt(arrWords(1)))).Read(arrWords(2)))
                Case "set"
                    Dim arrSet As String() = arrWords(2).Split(New Char() {" "c}, 2)
                    Return CStr(SettingsOf(Find(CInt(arrWords(1)))).Write(arrSet(0), CObj(If(arrSet.Length > 1, arrSet(1), ""))))
                Case "list"
                    Dim oSettings As ISettings = SettingsOf(Find(CInt(arrWords(1))))
                    Return String.Join(vbLf, Array.ConvertAll(oSettings.List, Function(s) s & "=" & CStr(oSettings.Read(s))))
                Case "stats"
                    Return CType(Find(CInt(arrWords(1))), IStatProvider).Stats.StatString("")
            End Select
            Dim iAppID As Integer = CInt(arrWords(0))
            Dim oCommand As IMTMSCommand = New MTMSCommand(CInt(arrWords(1)), If(arrWords.Length > 2, ParseData(arrWords(2)), Nothing))
            Dim oApp As IApplication = Find(iAppID)
            Dim lConn As Long = Interlocked.Increment(lConnection)
            Dim oResponse As IMTMSResponse
            If oApp Is Nothing Then
                oResponse = MTMSResponse.Status_NotAvailable
            Else
                oApp.NotifyConnectionOpen("console", lConn)
                oResponse = oApp.Command(lConn, oCommand)
                oApp.NotifyConnectionClose("console", lConn)
            End If
            Return "[" & lConn & "] " & iAppID & " " & oCommand.Command & " -> " & oResponse.StatusName & " " & GeneralConvert.Bytes2String(oResponse.Data)
        Catch ex As Exception
            Return "error: " & ex.Message
        End Try
    End Function

    Private Shared Function ParseData(ByVal sData As String) As Byte()
        If sData.StartsWith("@") Then Return File.ReadAllBytes(sData.Substring(1))
        If sData.StartsWith("hex:") Then Return GeneralConvert.Hex2Bytes(sData.Substring(4))
        Return GeneralConvert.String2Bytes(sData)
    End Function

End Class
