' Stand-in for the MTMS platform's Velvero.MTMSClientTools library: the cash register's XML
' messages and the dialog messages that the GUI application reads, written from their callers.
Imports System.Text
Imports System.Xml
Imports Velvero.MTMSTools

Namespace Velvero.MTMSClientTools

    Public Class XmlMessage

        Public Enum eCommand
            Unknown = 0
            Start_Request_Response = 1
            Stop_Request_Response = 2
            Start_Response = 3
        End Enum

        Public Enum eDirection
            Request = 0
            Response = 1
        End Enum
    End Class

    Public Interface IXmlMessage
        Function MessagePut(ByVal sXml As String) As Boolean
        Function MessagePut(ByVal eDirection As XmlMessage.eDirection, ByVal eCommand As XmlMessage.eCommand) As Boolean
        ReadOnly Property Cmd() As XmlMessage.eCommand
        Function GetAttributeValue(ByVal sElement As String, ByVal sAttribute As String) As String
        Sub SetAttributeValue(ByVal sElement As String, ByVal sAttribute As String, ByVal oValue As Object)
        Sub AddResponseStatus(ByVal sCode As String, ByVal sText As String)
        Sub MessageGet(ByRef sXml As String)
        ReadOnly Property DebugMessage() As String
    End Interface

    ''' <summary>
    ''' The POS protocol: a root xLiteRq or xLiteRs with a Cmd of "Start" or "Stop" and one level
    ''' of elements under it. Values are written out as given.
    ''' </summary>
    Public Class XmlLite
        Implements IXmlMessage

        Private Class Element
            Public Name As String
            Public ReadOnly Attributes As New List(Of KeyValuePair(Of String, String))
        End Class

        Private ReadOnly arrElements As New List(Of Element)
        Private eCmd As XmlMessage.eCommand

        Public Function MessagePut(ByVal sXml As String) As Boolean Implements IXmlMessage.MessagePut
            Dim oDocument As New XmlDocument
            Try
                oDocument.LoadXml(sXml)
            Catch
                Return False
            End Try
            Dim oRoot As XmlElement = oDocument.DocumentElement
            If oRoot.Name <> "xLiteRq" AndAlso oRoot.Name <> "xLiteRs" Then Return False
            arrElements.Clear()
            For Each oNode As XmlElement In oRoot.SelectNodes("descendant-or-self::*")
                Dim oElement As New Element With {.Name = oNode.Name}
                For Each oAttr As XmlAttribute In oNode.Attributes
                    oElement.Attributes.Add(New KeyValuePair(Of String, String)(oAttr.Name, oAttr.Value))
                Next
                arrElements.Add(oElement)
            Next
            Select Case oRoot.GetAttribute("Cmd")
                Case "Start"
                    eCmd = If(oRoot.Name = "xLiteRq", XmlMessage.eCommand.Start_Request_Response, XmlMessage.eCommand.Start_Response)
                Case "Stop"
                    eCmd = XmlMessage.eCommand.Stop_Request_Response
                Case Else
                    eCmd = XmlMessage.eCommand.Unknown
            End Select
            Return True
        End Function

        ''' <summary>
        ''' An empty message; a response to a start request has Cmd Start_Response.
        ''' </summary>
        Public Function MessagePut(ByVal eDirection As XmlMessage.eDirection, ByVal eCommand As XmlMessage.eCommand) As Boolean Implements IXmlMessage.MessagePut
            arrElements.Clear()
            Dim oRoot As New Element With {.Name = If(eDirection = XmlMessage.eDirection.Request, "xLiteRq", "xLiteRs")}
            arrElements.Add(oRoot)
            If eDirection = XmlMessage.eDirection.Response AndAlso eCommand = XmlMessage.eCommand.Start_Request_Response Then eCommand = XmlMessage.eCommand.Start_Response
            eCmd = eCommand
            Select Case eCommand
                Case XmlMessage.eCommand.Start_Request_Response, XmlMessage.eCommand.Start_Response
                    SetAttributeValue(oRoot.Name, "Cmd", "Start")
                Case XmlMessage.eCommand.Stop_Request_Response
                    SetAttributeValue(oRoot.Name, "Cmd", "Stop")
            End Select
            Return True
        End Function

        Public ReadOnly Property Cmd() As XmlMessage.eCommand Implements IXmlMessage.Cmd
            Get
                Return eCmd
            End Get
        End Property

        Private Function FindElement(ByVal sElement As String) As Element
            Return arrElements.Find(Function(o) o.Name = sElement)
        End Function

        Public Function GetAttributeValue(ByVal sElement As String, ByVal sAttribute As String) As String Implements IXmlMessage.GetAttributeValue
            Dim oElement As Element = FindElement(sElement)
            If oElement Is Nothing Then Return ""
            Dim i As Integer = oElement.Attributes.FindIndex(Function(o) o.Key = sAttribute)
            If i < 0 Then Return ""
            Return oElement.Attributes(i).Value
        End Function

        ''' <summary>
        ''' Adds the element under the root when it is missing.
        ''' </summary>
        Public Sub SetAttributeValue(ByVal sElement As String, ByVal sAttribute As String, ByVal oValue As Object) Implements IXmlMessage.SetAttributeValue
            Dim oElement As Element = FindElement(sElement)
            If oElement Is Nothing Then
                oElement = New Element With {.Name = sElement}
                arrElements.Add(oElement)
            End If
            Dim oItem As New KeyValuePair(Of String, String)(sAttribute, CStr(oValue))
            Dim i As Integer = oElement.Attributes.FindIndex(Function(o) o.Key = sAttribute)
            If i < 0 Then oElement.Attributes.Add(oItem) Else oElement.Attributes(i) = oItem
        End Sub

        Public Sub AddResponseStatus(ByVal sCode As String, ByVal sText As String) Implements IXmlMessage.AddResponseStatus
            Dim oElement As New Element With {.Name = "Status"}
            oElement.Attributes.Add(New KeyValuePair(Of String, String)("Code", sCode))
            oElement.Attributes.Add(New KeyValuePair(Of String, String)("Text", sText))
            arrElements.Add(oElement)
        End Sub

        Private Function Build(ByVal sIndent As String) As String
            Dim sb As New StringBuilder
            For i As Integer = 0 To arrElements.Count - 1
                If i > 0 Then sb.Append(sIndent)
                sb.Append("<" & arrElements(i).Name)
                For Each oAttr As KeyValuePair(Of String, String) In arrElements(i).Attributes
                    sb.Append(" " & oAttr.Key & "=""" & oAttr.Value & """")
                Next
                sb.Append(If(i = 0, ">", " />"))
            Next
            sb.Append(If(sIndent = "", "", vbCrLf) & "</" & arrElements(0).Name & ">")
            Return sb.ToString
        End Function

        Public Sub MessageGet(ByRef sXml As String) Implements IXmlMessage.MessageGet
            sXml = Build("")
        End Sub

        Public ReadOnly Property DebugMessage() As String Implements IXmlMessage.DebugMessage
            Get
                Return Build(vbCrLf & vbTab)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Builds the DialogRq documents the GUI application shows and reads its DialogRs answers.
    ''' </summary>
    Public Class DialogMessage

        Private Shared Function Attr(ByVal sName As String, ByVal sValue As String) As String
            Return " " & sName & "=""" & GeneralConvert.Str2Xml(CStr(sValue)).Replace(vbCr, "&#13;").Replace(vbLf, "&#10;") & """"
        End Function

        Private Shared Function Request(ByVal iMTMSID As Integer, ByVal sData As String, Optional ByVal sChildren As String = "") As String
            Return "<DialogRq" & Attr("MTMSID", iMTMSID) & "><Data" & sData & ">" & sChildren & "</Data></DialogRq>"
        End Function

        Private Shared Function Selections(ByVal ParamArray arrChoices As Object()) As String
            Dim sb As New StringBuilder
            For i As Integer = 0 To arrChoices.Length - 1 Step 2
                sb.Append("<Selection" & Attr("Id", arrChoices(i)) & Attr("Text", arrChoices(i + 1)) & " />")
            Next
            Return sb.ToString
        End Function

        ''' <summary>
        ''' Shown at once, with no wait.
        ''' </summary>
        Public Shared Function DialogText(ByVal sText As String, ByVal iMTMSID As Integer) As String
            Return Request(iMTMSID, Attr("CmdType", "A") & Attr("EventId", "0") & Attr("DisplayText", sText))
        End Function

        ''' <summary>
        ''' Shown for the GUI's own display time.
        ''' </summary>
        Public Shared Function DialogTextAndNoTimeout(ByVal sText As String, ByVal iMTMSID As Integer) As String
            Return DialogTextAndTimeout(sText, "", iMTMSID)
        End Function

        Public Shared Function DialogTextAndTimeout(ByVal sText As String, ByVal sTimeout As String, ByVal iMTMSID As Integer) As String
            Return Request(iMTMSID, Attr("CmdType", "D") & Attr("Timeout", sTimeout) & Attr("DisplayText", sText))
        End Function

        Public Shared Function DialogSelectList_YesNo(ByVal sText As String, ByVal iMTMSID As Integer, ByVal iId1 As Integer, ByVal sText1 As String, ByVal iId2 As Integer, ByVal sText2 As String) As String
            Return Request(iMTMSID, Attr("DisplayText", sText), Selections(iId1, sText1, iId2, sText2))
        End Function

        Public Shared Function DialogSelectList_YesNoTimeout(ByVal sText As String, ByVal sTimeout As String, ByVal iMTMSID As Integer, ByVal iId1 As Integer, ByVal sText1 As String, ByVal iId2 As Integer, ByVal sText2 As String) As String
            Return Request(iMTMSID, Attr("DisplayText", sText) & Attr("Timeout", sTimeout), Selections(iId1, sText1, iId2, sText2))
        End Function

        ''' <summary>
        ''' The first iChoices of the four selections.
        ''' </summary>
        Public Shared Function DialogSelectList_MultipleChoises(ByVal sText As String, ByVal iMTMSID As Integer, ByVal iId1 As Integer, ByVal sText1 As String, ByVal iId2 As Integer, ByVal sText2 As String, ByVal iId3 As Integer, ByVal sText3 As String, ByVal iId4 As Integer, ByVal sText4 As String, ByVal iChoices As Integer) As String
            Dim arrChoices As Object() = {iId1, sText1, iId2, sText2, iId3, sText3, iId4, sText4}
            ReDim Preserve arrChoices(Math.Min(iChoices, 4) * 2 - 1)
            Return Request(iMTMSID, Attr("DisplayText", sText), Selections(arrChoices))
        End Function

        ''' <summary>
        ''' The SelectionId of a DialogRs answer, 0 when it is missing or not a number.
        ''' </summary>
        Public Shared Function ReadSelectionId(ByVal bData As Byte()) As Integer
            Try
                Dim oDocument As New XmlDocument
                oDocument.LoadXml(GeneralConvert.Bytes2String(bData))
                Dim oNode As XmlNode = oDocument.SelectSingleNode("DialogRs/Data/@SelectionId")
                If oNode Is Nothing OrElse Not IsNumeric(oNode.Value) Then Return 0
                Return CInt(oNode.Value)
            Catch
                Return 0
            End Try
        End Function
    End Class

End Namespace
