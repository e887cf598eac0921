' Stand-in for the TMS (the terminal management server): it hands an application the parameter
' files that lie beside the server as <id>_<name>, through the application's own 5000 and 5001.
Imports System.IO
Imports Velvero.MTMSInterface
Imports Velvero.MTMSTools

Public Class TMS
    Inherits StandIn

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "TMS stand-in"
        End Get
    End Property

    ''' <summary>
    ''' 7: send the asking application its parameter files; 5: update registration.
    ''' </summary>
    Public Overrides Function Command(ByVal lConnectionID As Long, ByRef oCommand As IMTMSCommand) As IMTMSResponse
        Select Case oCommand.Command
            Case 5
                Return MTMSResponse.Status_OK
            Case 7
                Dim iApp As Integer = GeneralConvert.Bytes2Int(oCommand.Data)
                Dim oResponse As IMTMSResponse = Redirect(iApp, lConnectionID, New MTMSCommand(5000, GeneralConvert.Int2Bytes(iApp)))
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
                        oResponse = Redirect(iApp, lConnectionID, New MTMSCommand(5001, oFile.ArrayGet))
                        If oResponse.Status <> 0 Then Return oResponse
                    End If
                End While
                Return MTMSResponse.Status_OK
        End Select
        Return MTMSResponse.Status_UnknownCommand
    End Function
End Class
