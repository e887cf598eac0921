' Stand-in for the payment terminal (a device): it takes the terminal packets that arrive as
' MTMS command 10 and answers each from the request and its own settings.
Imports System.Text
Imports System.Xml
Imports Velvero.MTMSInterface
Imports Velvero.MTMSTools

Public Class Terminal
    Inherits StandIn
    Implements ISettingsProvider


    ''' <summary>
    ''' The card the terminal reads and how it treats it. CVM "A" is PIN, "/" none, anything
    ''' else a signature; IdentityCheck 1 asks for an identity check.
    ''' </summary>
    Private Class TerminalSettings
        Inherits SettingBase
        Implements ISettings

        Protected Friend Pan As String = "5413330089010012"
        Protected Friend CardName As String = "MASTERCARD"
        Protected Friend CVM As String = "A"
        Protected Friend IdentityCheck As Byte = 0
        Protected Friend DeclineAbove As Integer = 100000
        Protected Friend IssuerId As Short = 1
        Protected Friend TerminalId As String = "T0000001"
        Protected Friend CardAcceptorCode As String = "000012345"
        Protected Friend ACUFrame As Boolean = False
        Protected Friend ReadOnly Log As New LogWriter("Terminal.Application", "Terminal")

        Private Function ListSettings() As String() Implements ISettings.List
            Return List()
        End Function

        Private Function ReadSetting(ByVal sSetting As String) As Object Implements ISettings.Read
            Return Read(sSetting)
        End Function

        Private Function WriteSetting(ByVal sSetting As String, ByRef oValue As Object) As Boolean Implements ISettings.Write
            ' The server's log writer goes to the terminal's log, as the applications do.
            If LCase(sSetting) = "log" Then
                Log.TargetLog = oValue
                Return True
            End If
            Return Write(sSetting, oValue)
        End Function

        Private Function ReadXML(ByRef oNode As XmlNode) As Boolean Implements ISettings.ReadXML
            Return ReadXMLTo(oNode, Me)
        End Function
    End Class

    ''' <summary>
    ''' What one card application approved since the last end of day.
    ''' </summary>
    Private Class Totals
        Public Payments, Refunds As Integer
        Public PaymentAmount, RefundAmount As Integer
    End Class

    Private Const iTransactionType As Integer = &H9F9901
    Private Const iAmountAuthorized As Integer = &H81
    Private Const iAmountOther As Integer = &H9F04

    Private ReadOnly Setting As New TerminalSettings
    Private ReadOnly arrTotals As New Dictionary(Of String, Totals)
    Private iSession As Integer = 1
    Private iTransactionNumber As Integer
    Private bReceiptOpen As Boolean

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "Payment terminal stand-in"
        End Get
    End Property

    Public ReadOnly Property Settings() As ISettings Implements ISettingsProvider.Settings
        Get
            Return Setting
        End Get
    End Property

    Public Overrides Function Command(ByVal lConnectionID As Long, ByRef oCommand As IMTMSCommand) As IMTMSResponse
        Select Case oCommand.Command
            Case 6000, 6001
                Setting.Log.Write("installation command " & oCommand.Command)
                Return MTMSResponse.Status_OK
            Case 10
                Dim oRequest As New ManCommand With {.ACUFrame = Setting.ACUFrame}
                Try
                    oRequest.PacketSet(oCommand.Data)
                Catch ex As Exception
                    Setting.Log.Write("packet does not decode: " & ex.Message)
                    Return MTMSResponse.Status_FAILED
                End Try
                Dim oAnswer As New ManCommand With {.ACUFrame = Setting.ACUFrame, .PacketType = oRequest.PacketType, .ApplicationType = oRequest.ApplicationType, .Command = oRequest.Command}
                Setting.Log.Write("command " & oRequest.Command)
                Select Case oRequest.Command
                    Case 251
                        If bReceiptOpen Then oAnswer.Status = MTMSStatus.AlreadyExists Else bReceiptOpen = True
                    Case 252
                        bReceiptOpen = False
                    Case 250, 255
                    Case 222
                        Try
                            oAnswer.Data = Payment(oRequest.Data)
                        Catch ex As Exception
                            Setting.Log.Write("payment request does not decode: " & ex.Message)
                            Return MTMSResponse.Status_FAILED
                        End Try
                    Case Else
                        Return MTMSResponse.Status_UnknownCommand
                End Select
                Return New MTMSResponse(MTMSStatus.OK, oAnswer.PacketGet)
        End Select
        Return MTMSResponse.Status_UnknownCommand
    End Function

    Private Shared Function Tag(ByVal iTag As Integer) As String
        Return Hex(iTag)
    End Function

    ''' <summary>
    ''' Payments, refunds and loyalty types approve up to DeclineAbove; end of day (6) reports
    ''' and clears the totals; offline upload (9) and bank parameters (8) succeed.
    ''' </summary>
    Private Function Payment(ByVal bData As Byte()) As Byte()
        Dim oRequest As New BER_TLV
        oRequest.MessagePut(bData)
        Dim oAnswer As New BER_TLV
        Dim iType As Integer = oRequest.ReadTAG_Integer(Tag(iTransactionType))
        Dim iAmount As Integer = oRequest.ReadTAG_Integer(Tag(iAmountAuthorized))
        Setting.Log.Write("transaction type " & iType & " amount " & iAmount & vbCrLf & oRequest.DebugMessage)

        Select Case iType
            Case 6
                oAnswer.WriteTAG(Tag(&H9F9907), GeneralConvert.Int2Bytes(0))
                oAnswer.WriteTAG(Tag(&H9F990C), GeneralConvert.Byte2Bytes(CByte(iSession Mod 256)))
                oAnswer.WriteTAG(Tag(&H9F9918), EndOfDayData())
                oAnswer.WriteTAG(Tag(&H9F990D), GeneralConvert.String2Bytes(Setting.TerminalId & ChrW(0)))
                oAnswer.WriteTAG(Tag(&H9F992C), GeneralConvert.String2Bytes(Setting.CardAcceptorCode))
                iSession += 1
            Case 8, 9
                oAnswer.WriteTAG(Tag(&H9F9907), GeneralConvert.Int2Bytes(0))
            Case Else
                Approve(oRequest, oAnswer, iType, iAmount)
        End Select

        Dim bAnswer As Byte() = Nothing
        oAnswer.MessageGet(bAnswer)
        Return bAnswer
    End Function

    Private Sub Approve(ByVal oRequest As BER_TLV, ByVal oAnswer As BER_TLV, ByVal iType As Integer, ByVal iAmount As Integer)
        Dim bApproved As Boolean = iAmount <= Setting.DeclineAbove
        Dim sTypeName As String = TypeName(iType)
        iTransactionNumber += 1
        Dim bArchive As Byte() = If(oRequest.ReadTAG_Bytes(Tag(&H9F9904)), GeneralConvert.Int2Bytes(iTransactionNumber).Skip(1).ToArray)

        oAnswer.WriteTAG(Tag(&H9F9907), GeneralConvert.Int2Bytes(If(bApproved, 0, 5)))
        If Not bApproved Then oAnswer.WriteTAG(Tag(&H9F992F), GeneralConvert.String2Bytes("Amount over limit " & CreateAmount(Setting.DeclineAbove)))
        For Each iEcho As Integer In {iAmountAuthorized, iAmountOther}
            If oRequest.ReadTAG_Bytes(Tag(iEcho)) IsNot Nothing Then oAnswer.WriteTAG(Tag(iEcho), oRequest.ReadTAG_Bytes(Tag(iEcho)))
        Next
        oAnswer.WriteTAG(Tag(&H9F990E), GeneralConvert.String2Bytes(Setting.Pan & ChrW(0)))
        oAnswer.WriteTAG(Tag(&H9F990F), GeneralConvert.String2Bytes(Setting.CardName & ChrW(0)))
        oAnswer.WriteTAG(Tag(&H9F991F), GeneralConvert.String2Bytes(Setting.CVM))
        oAnswer.WriteTAG(Tag(&H9F9927), GeneralConvert.Byte2Bytes(Setting.IdentityCheck))
        oAnswer.WriteTAG(Tag(&H9F9929), GeneralConvert.Byte2Bytes(1))
        oAnswer.WriteTAG(Tag(&H9F9915), GeneralConvert.String2Bytes("C"))
        oAnswer.WriteTAG(Tag(&H4F), GeneralConvert.Hex2Bytes("A0000000041010"))
        oAnswer.WriteTAG(Tag(&H95), GeneralConvert.Hex2Bytes("0000008000"))
        oAnswer.WriteTAG(Tag(&H9B), GeneralConvert.Hex2Bytes("E800"))
        oAnswer.WriteTAG(Tag(&H9F9913), GeneralConvert.String2Bytes("N"))
        oAnswer.WriteTAG(Tag(&H9F990D), GeneralConvert.String2Bytes(Setting.TerminalId & ChrW(0)))
        oAnswer.WriteTAG(Tag(&H9F992C), GeneralConvert.String2Bytes(Setting.CardAcceptorCode))
        oAnswer.WriteTAG(Tag(&H9F9904), bArchive)
        oAnswer.WriteTAG(Tag(&H9F990B), GeneralConvert.Int2Bytes(Setting.IssuerId).Skip(2).ToArray)
        ' Pre-authorisations and their follow-ups carry the transaction's own data back.
        If oRequest.ReadTAG_Bytes(Tag(&H9F9949)) IsNot Nothing Then oAnswer.WriteTAG(Tag(&H9F9950), bArchive.Concat(GeneralConvert.Int2Bytes(iAmount)).ToArray)

        Dim sCVM As String = If(UCase(Setting.CVM) = "A", "PIN USED", If(Setting.CVM = "/", "NO CVM", "SIGNATURE"))
        Dim sResult As String = If(bApproved, "APPROVED", "DECLINED")
        Dim sReceipt As String = "TERMINAL " & Setting.TerminalId & vbLf & sTypeName & vbLf & "AMOUNT EUR " & CreateAmount(iAmount) & vbLf
        Dim sCard As String = Setting.CardName & vbLf & sCVM & vbLf & "REF " & GeneralConvert.Bytes2Hex(bArchive) & vbLf & sResult & vbLf
        oAnswer.WriteTAG(Tag(&H9F993A), GeneralConvert.String2Bytes(sReceipt & "CARD ****" & Right(Setting.Pan, 4) & vbLf & sCard & ChrW(0)))
        oAnswer.WriteTAG(Tag(&H9F9939), GeneralConvert.String2Bytes(sReceipt & "CARD " & Setting.Pan & vbLf & sCard & ChrW(0)))
        Setting.Log.Write(sTypeName & " " & sResult)

        If bApproved Then
            If Not arrTotals.ContainsKey(Setting.CardName) Then arrTotals(Setting.CardName) = New Totals
            With arrTotals(Setting.CardName)
                If iType = 5 Then
                    .Refunds += 1
                    .RefundAmount += iAmount
                ElseIf iType <> &HA AndAlso iType <> &HB AndAlso iType <> &HC Then
                    .Payments += 1
                    .PaymentAmount += iAmount
                End If
            End With
        End If
    End Sub

    Private Shared Function TypeName(ByVal iType As Integer) As String
        Select Case iType
            Case 0 : Return "PURCHASE"
            Case 5 : Return "REFUND"
            Case 3 : Return "CASHBACK"
            Case &HA, &HC : Return "LOYALTY"
            Case &HB : Return "LOYALTY REMOVED"
            Case Else : Return "TRANSACTION " & iType
        End Select
    End Function

    Private Shared Function CreateAmount(ByVal iAmount As Integer) As String
        Return (iAmount \ 100) & "," & (iAmount Mod 100).ToString("00")
    End Function

    ''' <summary>
    ''' One record for each card application: a 32-byte name, the session, five 16-bit counts,
    ''' a spare byte, five 32-bit amounts, the status and three spare bytes.
    ''' </summary>
    Private Function EndOfDayData() As Byte()
        Dim arr As New List(Of Byte)
        For Each oItem As KeyValuePair(Of String, Totals) In arrTotals
            With oItem.Value
                arr.AddRange(GeneralConvert.String2Bytes(Left(oItem.Key, 32).PadRight(32, ChrW(0))))
                arr.Add(CByte(iSession Mod 256))
                For Each iCount As Integer In {.Payments, 0, .Refunds, 0, .Payments + .Refunds}
                    arr.AddRange(GeneralConvert.Int2Bytes(iCount).Skip(2))
                Next
                arr.Add(0)
                For Each iSum As Integer In {.PaymentAmount, 0, .RefundAmount, 0, .PaymentAmount - .RefundAmount}
                    arr.AddRange(GeneralConvert.Int2Bytes(iSum))
                Next
                arr.AddRange(New Byte() {0, 0, 0, 0})
            End With
        Next
        arrTotals.Clear()
        Return arr.ToArray
    End Function
End Class
