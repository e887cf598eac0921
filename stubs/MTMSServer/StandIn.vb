' Stand-in base for the terminal and TMS stand-ins that the MTMS server stand-in hosts beside the
' applications: the parts of IApplication that they share.
Imports System.Xml
Imports Velvero.MTMSInterface

Public MustInherit Class StandIn
    Implements IApplication

    Public Event CommandConnection(ByVal lCommand As Integer, ByVal lConnectionID As Long, ByRef oCommand As IMTMSCommand, ByRef oResponse As IMTMSResponse) Implements IApplication.CommandConnection
    Public Event CommandConnectionNoResponse(ByVal lConnectionID As Long, ByRef oCommand As IMTMSCommand) Implements IApplication.CommandConnectionNoResponse
    Public Event CommandRedirect(ByVal iAppType As Integer, ByVal iAppIDFrom As Integer, ByVal lConnectionID As Long, ByRef oCommand As IMTMSCommand, ByRef oResponse As IMTMSResponse) Implements IApplication.CommandRedirect

    Public Property ApplicationID() As Integer Implements IApplication.ApplicationID

    Public MustOverride ReadOnly Property Name() As String Implements IApplication.Name

    Public MustOverride Function Command(ByVal lConnectionID As Long, ByRef oCommand As IMTMSCommand) As IMTMSResponse Implements IApplication.Command

    ''' <summary>
    ''' Sends a command to another application through the server.
    ''' </summary>
    Protected Function Redirect(ByVal iAppType As Integer, ByVal lConnectionID As Long, ByVal oCommand As IMTMSCommand) As IMTMSResponse
        Dim oResponse As IMTMSResponse = Nothing
        RaiseEvent CommandRedirect(iAppType, ApplicationID, lConnectionID, oCommand, oResponse)
        Return oResponse
    End Function

    Public Sub NotifyConnectionOpen(ByVal sConnectionName As String, ByVal lConnectionID As Long) Implements IApplication.NotifyConnectionOpen
    End Sub

    Public Sub NotifyConnectionClose(ByVal sConnectionName As String, ByVal lConnectionID As Long) Implements IApplication.NotifyConnectionClose
    End Sub

    Public Function AddClient(ByRef oNodeSettings As XmlNode) As Boolean Implements IApplication.AddClient
        Return False
    End Function

    Public Function ServerStart() As Boolean Implements IApplication.ServerStart
        Return True
    End Function

    Public Function ServerStop() As Boolean Implements IApplication.ServerStop
        Return True
    End Function

End Class
