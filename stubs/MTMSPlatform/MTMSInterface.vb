' Stand-in for the MTMS platform's Velvero.MTMSInterface library: the contracts between the
' MTMS server and the applications it loads, written from what the applications call.
Imports System.Xml

Namespace Velvero.MTMSInterface

    Public Enum MTMSStatus
        OK = 0
        Status_OK = 0
        Status_FAILED = 1
        Status_NotAvailable = 2
        Status_UnknownCommand = 3
        Status_InvalidParameter = 4
        Status_TerminalBusy = 5
        AlreadyExists = 6
        PosOpenFailed = 7
    End Enum

    Public Interface IMTMSCommand
        ReadOnly Property Command() As Integer
        Property Data() As Byte()
    End Interface

    Public Interface IMTMSResponse
        ReadOnly Property Status() As MTMSStatus
        ReadOnly Property StatusName() As String
        ReadOnly Property Data() As Byte()
    End Interface

    Public Class MTMSCommand
        Implements IMTMSCommand

        Private ReadOnly iCommand As Integer
        Private bData As Byte()

        Public Sub New(ByVal iCommand As Integer)
            Me.iCommand = iCommand
        End Sub

        Public Sub New(ByVal iCommand As Integer, ByVal Data As Byte())
            Me.iCommand = iCommand
            bData = Data
        End Sub

        Public ReadOnly Property Command() As Integer Implements IMTMSCommand.Command
            Get
                Return iCommand
            End Get
        End Property

        Public Property Data() As Byte() Implements IMTMSCommand.Data
            Get
                Return bData
            End Get
            Set(ByVal value As Byte())
                bData = value
            End Set
        End Property
    End Class

    Public Class MTMSResponse
        Implements IMTMSResponse

        Private ReadOnly eStatus As MTMSStatus
        Private ReadOnly bData As Byte()

        Public Sub New(ByVal eStatus As MTMSStatus)
            Me.eStatus = eStatus
        End Sub

        Public Sub New(ByVal eStatus As MTMSStatus, ByVal Data As Byte())
            Me.eStatus = eStatus
            bData = Data
        End Sub

        Public ReadOnly Property Status() As MTMSStatus Implements IMTMSResponse.Status
            Get
                Return eStatus
            End Get
        End Property

        Public ReadOnly Property StatusName() As String Implements IMTMSResponse.StatusName
            Get
                ' OK and Status_OK share 0; the other values each have one name.
                If eStatus = MTMSStatus.OK Then Return "OK"
                Return eStatus.ToString
            End Get
        End Property

        Public ReadOnly Property Data() As Byte() Implements IMTMSResponse.Data
            Get
                Return bData
            End Get
        End Property

        Public Shared ReadOnly Property Status_OK() As MTMSResponse
            Get
                Return New MTMSResponse(MTMSStatus.OK)
            End Get
        End Property

        Public Shared ReadOnly Property Status_FAILED() As MTMSResponse
            Get
                Return New MTMSResponse(MTMSStatus.Status_FAILED)
            End Get
        End Property

        Public Shared ReadOnly Property Status_NotAvailable() As MTMSResponse
            Get
                Return New MTMSResponse(MTMSStatus.Status_NotAvailable)
            End Get
        End Property

        Public Shared ReadOnly Property Status_UnknownCommand() As MTMSResponse
            Get
                Return New MTMSResponse(MTMSStatus.Status_UnknownCommand)
            End Get
        End Property

        Public Shared ReadOnly Property Status_InvalidParameter() As MTMSResponse
            Get
                Return New MTMSResponse(MTMSStatus.Status_InvalidParameter)
            End Get
        End Property
    End Class

    Public Interface IApplication
        Event CommandConnection(ByVal lCommand As Integer, ByVal lConnectionID As Long, ByRef oCommand As IMTMSCommand, ByRef oResponse As IMTMSResponse)
        Event CommandConnectionNoResponse(ByVal lConnectionID As Long, ByRef oCommand As IMTMSCommand)
        Event CommandRedirect(ByVal iAppType As Integer, ByVal iAppIDFrom As Integer, ByVal lConnectionID As Long, ByRef oCommand As IMTMSCommand, ByRef oResponse As IMTMSResponse)
        Property ApplicationID() As Integer
        ReadOnly Property Name() As String
        Function Command(ByVal lConnectionID As Long, ByRef oCommand As IMTMSCommand) As IMTMSResponse
        Sub NotifyConnectionOpen(ByVal sConnectionName As String, ByVal lConnectionID As Long)
        Sub NotifyConnectionClose(ByVal sConnectionName As String, ByVal lConnectionID As Long)
        Function AddClient(ByRef oNodeSettings As XmlNode) As Boolean
        Function ServerStart() As Boolean
        Function ServerStop() As Boolean
    End Interface

    Public Interface IStatBag
        Function StatString(ByVal sPrefix As String) As String
    End Interface

    Public Interface IStatProvider
        ReadOnly Property Stats() As IStatBag
    End Interface

    Public Interface ISettings
        Function List() As String()
        Function Read(ByVal sSetting As String) As Object
        Function Write(ByVal sSetting As String, ByRef oValue As Object) As Boolean
        Function ReadXML(ByRef oNodeSettings As XmlNode) As Boolean
    End Interface

    Public Interface ISettingsProvider
        ReadOnly Property Settings() As ISettings
    End Interface

    Public Interface ISchedulerJob
        ReadOnly Property JobID() As Integer
        ReadOnly Property JobTime() As DateTime
    End Interface

    Public Interface ISchedulerClient
        Event ScheduleJob(ByVal oJob As ISchedulerJob)
        Function ExecuteJob(ByRef oJob As ISchedulerJob) As Boolean
        Function RequestJobs(ByVal oNextRequest As DateTime) As Boolean
    End Interface

    Public Class SchedulerJob
        Implements ISchedulerJob

        Private ReadOnly iJobID As Integer
        Private ReadOnly dTime As DateTime

        Public Sub New(ByVal oClient As ISchedulerClient, ByVal iJobID As Integer, ByVal dTime As DateTime, ByVal oData As Object)
            Me.iJobID = iJobID
            Me.dTime = dTime
        End Sub

        Public ReadOnly Property JobID() As Integer Implements ISchedulerJob.JobID
            Get
                Return iJobID
            End Get
        End Property

        Public ReadOnly Property JobTime() As DateTime Implements ISchedulerJob.JobTime
            Get
                Return dTime
            End Get
        End Property
    End Class

End Namespace
