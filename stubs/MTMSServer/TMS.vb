' Stand-in for the TMS (the terminal management server): it hands an application the parameter
' files that lie beside the server as <id>_<name>, through the application's own 5000 and 5001.
Imports System.IO
Imports System.Xml
Imports Velvero.MTMSInterface
Imports Velvero.MTMSTools

Public Class TMS
    Implements IApplication

    Public Event CommandConnection(ByVal lCommand As Integer, ByVal lConnectionID As Long, ByRef oCommand As IMTMSCommand, ByRef oResponse As IMTMSResponse) Implements IApplication.CommandConnection
    Public Event CommandConnectionNoResponse(ByVal lConnectionID As Long, ByRef oCommand As IMTMSCommand) Implements IApplication.CommandConnectionNoResponse
    Public Event CommandRedirect(ByVal iAppType As Integer, ByVal iAppIDFrom As Integer, ByVal lConnectionID As Long, ByRef oCommand As IMTMSCommand, ByRef oResponse As IMTMSResponse) Implements IApplication.CommandRedirect

    Public Property ApplicationID() As Integer Implements IApplication.ApplicationID

    Public ReadOnly Property Name() As String Implements IApplication.Name
        Get
            Return "TMS stand-in"
        End Get
    End Property

    ''' <summary>
    ''' 7: send the asking application its parameter files; 5: update registration.
    ''' </summary>
    Public Function Command(ByVal lConnectionID As Long, ByRef oCommand As IMTMSCommand) As IMTMSResponse Implements IApplication.Command
        Select Case oCommand.Command
            Case 5
                Return MTMSResponse.Status_OK
            Case 7
                Dim iApp As Integer = GeneralConvert.Bytes2Int(oCommand.Data)
                Dim oResponse As IMTMSResponse = Nothing
                RaiseEvent CommandRedirect(iApp, ApplicationID, lConnectionID, New MTMSCommand(5000, GeneralConvert.Int2Bytes(iApp)), oResponse)
                If oResponse.Status <> 0 Then Return oResponse
                Dim oList As New ByteArray(oResponse.Data)
                Dim iPos As Integer = 0
                While iPos < oList.Len
                    Dim sName As String = oList.ValueVarString(iPos, True)
                    Dim sFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, iApp & "_" & sName)
                    If File.Exists(sFile) Then
                        Dim oFile As New ByteArray
                        oFile.Append(iApp)
                        oFile.AppendVar(sName)
                        oFile.AppendVar(FileMisc.FileRead(sFile))
                        RaiseEvent CommandRedirect(iApp, ApplicationID, lConnectionID, New MTMSCommand(5001, oFile.ArrayGet), oResponse)
                        If oResponse.Status <> 0 Then Return oResponse
                    End If
                End While
                Return MTMSResponse.Status_OK
        End Select
        Return MTMSResponse.Status_UnknownCommand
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
