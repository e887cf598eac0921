' Stand-in for the MTMS platform's Velvero.MTMSTools library: logging, settings and statistics
' over the applications' own fields, threads, files, conversions and the terminal's packet
' formats, written from what the applications call.
Imports System.IO
Imports System.Reflection
Imports System.Linq
Imports System.Text
Imports System.Xml
Imports System.Formats.Asn1
Imports Velvero.MTMSInterface

Namespace Velvero.MTMSTools

    ''' <summary>
    ''' One line per Long field of the derived class: prefix, name, "=", value.
    ''' </summary>
    Public Class StatBagBase
        Implements IStatBag

        Public Function StatString(ByVal sPrefix As String) As String Implements IStatBag.StatString
            Dim sb As New StringBuilder
            For Each oField As FieldInfo In Me.GetType.GetFields(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
                If oField.FieldType Is GetType(Long) Then sb.Append(sPrefix & oField.Name & "=" & CStr(oField.GetValue(Me)) & vbCrLf)
            Next
            Return sb.ToString
        End Function
    End Class

    ''' <summary>
    ''' List, Read and Write over the fields of the derived settings class, by name without case.
    ''' </summary>
    Public Class SettingBase

        Private Function Fields() As FieldInfo()
            Return Me.GetType.GetFields(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
        End Function

        Private Function FindField(ByVal sName As String) As FieldInfo
            Return Array.Find(Fields, Function(o) String.Compare(o.Name, sName, True) = 0)
        End Function

        Public Function List() As String()
            Return Array.ConvertAll(Fields, Function(o) o.Name)
        End Function

        Public Function Read(ByVal sName As String) As Object
            Dim oField As FieldInfo = FindField(sName)
            If oField Is Nothing Then Return Nothing
            Return oField.GetValue(Me)
        End Function

        Public Function Write(ByVal sName As String, ByVal oValue As Object) As Boolean
            Dim oField As FieldInfo = FindField(sName)
            If oField Is Nothing Then Return False
            oField.SetValue(Me, CTypeDynamic(oValue, oField.FieldType))
            Return True
        End Function

        ''' <summary>
        ''' Every attribute of the node goes through the application's own Write.
        ''' </summary>
        Public Shared Function ReadXMLTo(ByVal oNode As XmlNode, ByVal oSettings As ISettings) As Boolean
            If oNode Is Nothing OrElse oNode.Attributes Is Nothing Then Return False
            Dim bOK As Boolean = True
            For Each oAttr As XmlAttribute In oNode.Attributes
                Dim oValue As Object = oAttr.Value
                If Not oSettings.Write(oAttr.Name, oValue) Then bOK = False
            Next
            Return bOK
        End Function
    End Class

    Public Class LogWriter

        Public Class LogStats
            Inherits StatBagBase
            Protected Friend Lines As Long
            Protected Friend Debugs As Long
            Protected Friend Warnings As Long
            Protected Friend Errors As Long
        End Class

        Private ReadOnly sName As String
        Private oTarget As TextWriter
        Public ShortName As String
        Public DebugMode As Boolean
        Public ReadOnly Stats As New LogStats

        Public Sub New(ByVal sName As String, ByVal sShortName As String)
            Me.sName = sName
            ShortName = sShortName
        End Sub

        ''' <summary>
        ''' The writer handed in by the "log" setting; standard error until one is set.
        ''' </summary>
        Public Property TargetLog() As Object
            Get
                Return oTarget
            End Get
            Set(ByVal value As Object)
                oTarget = TryCast(value, TextWriter)
            End Set
        End Property

        Private Sub Put(ByVal sLevel As String, ByVal sText As String, ByVal lConnectionID As Long)
            Dim oOut As TextWriter = If(oTarget, Console.Error)
            Dim sLine As String = Now.ToString("HH:mm:ss.fff") & " " & ShortName & If(lConnectionID <> 0, " [" & lConnectionID & "]", "") & sLevel & " " & sText
            SyncLock oOut
                oOut.WriteLine(sLine)
                oOut.Flush()
            End SyncLock
        End Sub

        Public Sub Write(ByVal sText As String, Optional ByVal lConnectionID As Long = 0)
            Stats.Lines += 1
            Put("", sText, lConnectionID)
        End Sub

        Public Sub Debug(ByVal sText As String)
            If Not DebugMode Then Exit Sub
            Stats.Debugs += 1
            Put(" DEBUG", sText, 0)
        End Sub

        Public Sub Warning(ByVal sText As String)
            Stats.Warnings += 1
            Put(" WARNING", sText, 0)
        End Sub

        Public Sub [Error](ByVal sText As String)
            Stats.Errors += 1
            Put(" ERROR", sText, 0)
        End Sub

        ''' <summary>
        ''' Called from Catch blocks that name no exception: the one VB's Err holds on this thread
        ''' is logged with where it happened.
        ''' </summary>
        Public Sub AppError(ByVal sWhere As String, Optional ByVal oDetail As Object = Nothing)
            Dim ex As Exception = Err.GetException
            [Error](sName & "." & sWhere & If(oDetail Is Nothing, "", " " & CStr(oDetail)) & If(ex Is Nothing, "", ": " & ex.ToString))
        End Sub
    End Class

    ''' <summary>
    ''' Add, Count and For Each under a lock; For Each walks a copy.
    ''' </summary>
    Public Class SafeCollection
        Implements IEnumerable

        Private ReadOnly arr As New ArrayList

        Public Sub Add(ByVal oItem As Object)
            SyncLock arr
                arr.Add(oItem)
            End SyncLock
        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                SyncLock arr
                    Return arr.Count
                End SyncLock
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            SyncLock arr
                Return arr.ToArray.GetEnumerator
            End SyncLock
        End Function
    End Class

    ''' <summary>
    ''' Runs each callback on a background STA thread of its own, so a window can run there;
    ''' iMax above 0 lets that many run at once.
    ''' </summary>
    Public Class ThreadPool

        Private ReadOnly oSlots As Threading.Semaphore

        Public Sub New(ByVal iMax As Integer)
            If iMax > 0 Then oSlots = New Threading.Semaphore(iMax, iMax)
        End Sub

        Public Sub Execute(ByVal oCallback As Threading.WaitCallback, ByVal oData As Object)
            Dim oThread As New Threading.Thread(
                Sub()
                    If oSlots IsNot Nothing Then oSlots.WaitOne()
                    Try
                        oCallback(oData)
                    Finally
                        If oSlots IsNot Nothing Then oSlots.Release()
                    End Try
                End Sub)
            oThread.IsBackground = True
            oThread.SetApartmentState(Threading.ApartmentState.STA)
            oThread.Start()
        End Sub
    End Class

    ''' <summary>
    ''' Text files in GeneralConvert's one-byte encoding.
    ''' </summary>
    Public Class FileMisc

        Public Shared Function FileRead(ByVal sPath As String) As String
            Return GeneralConvert.Bytes2String(File.ReadAllBytes(sPath))
        End Function

        Public Shared Function FileRead(ByVal sPath As String, ByRef sText As String) As Boolean
            Try
                sText = FileRead(sPath)
                Return True
            Catch
                Return False
            End Try
        End Function

        Public Shared Function FileWrite(ByVal sPath As String, ByVal sText As String) As Boolean
            Return FileWrite(sPath, GeneralConvert.String2Bytes(sText))
        End Function

        Public Shared Function FileWrite(ByVal sPath As String, ByVal bData As Byte()) As Boolean
            Try
                File.WriteAllBytes(sPath, bData)
                Return True
            Catch
                Return False
            End Try
        End Function
    End Class

    Public Class GeneralConvert

        Private Shared ReadOnly oLatin1 As Encoding = Encoding.GetEncoding(28591)

        Public Shared Function String2Bytes(ByVal s As String) As Byte()
            Return oLatin1.GetBytes(If(s, ""))
        End Function

        Public Shared Function Bytes2String(ByVal b As Byte()) As String
            If b Is Nothing Then Return ""
            Return oLatin1.GetString(b)
        End Function

        Public Shared Function Bytes2Hex(ByVal b As Byte()) As String
            If b Is Nothing Then Return ""
            Return BitConverter.ToString(b).Replace("-", "")
        End Function

        Public Shared Function Hex2Bytes(ByVal s As String) As Byte()
            Dim b(s.Length \ 2 - 1) As Byte
            For i As Integer = 0 To b.Length - 1
                b(i) = Convert.ToByte(s.Substring(i * 2, 2), 16)
            Next
            Return b
        End Function

        Public Shared Function String2Hex(ByVal s As String) As String
            Return Bytes2Hex(String2Bytes(s))
        End Function

        Public Shared Function Hex2String(ByVal s As String) As String
            Return Bytes2String(Hex2Bytes(s))
        End Function

        Public Shared Function Int2Bytes(ByVal i As Integer) As Byte()
            Return New Byte() {CByte((i >> 24) And &HFF), CByte((i >> 16) And &HFF), CByte((i >> 8) And &HFF), CByte(i And &HFF)}
        End Function

        ''' <summary>
        ''' Big-endian value of the bytes given (up to four).
        ''' </summary>
        Public Shared Function Bytes2Int(ByVal b As Byte()) As Integer
            Dim i As Integer = 0
            For Each x As Byte In b
                i = (i << 8) Or x
            Next
            Return i
        End Function

        Public Shared Function Bytes2Short(ByVal b As Byte()) As Short
            Return CShort(If(b(0) >= &H80, (CInt(b(0)) << 8 Or b(1)) - &H10000, CInt(b(0)) << 8 Or b(1)))
        End Function

        Public Shared Function Byte2Bytes(ByVal b As Byte) As Byte()
            Return New Byte() {b}
        End Function

        ''' <summary>
        ''' Returns what stands before the first sDelim and removes it and the delimiter from s;
        ''' without sDelim, returns all of s and leaves "".
        ''' </summary>
        Public Shared Function CutString(ByRef s As String, ByVal sDelim As String) As String
            Dim i As Integer = s.IndexOf(sDelim, StringComparison.Ordinal)
            Dim sHead As String
            If i < 0 Then
                sHead = s
                s = ""
            Else
                sHead = s.Substring(0, i)
                s = s.Substring(i + sDelim.Length)
            End If
            Return sHead
        End Function

        Public Shared Function BytesFind(ByVal b As Byte(), ByVal bPattern As Byte()) As Integer
            For i As Integer = 0 To b.Length - bPattern.Length
                Dim j As Integer = 0
                While j < bPattern.Length AndAlso b(i + j) = bPattern(j)
                    j += 1
                End While
                If j = bPattern.Length Then Return i
            Next
            Return -1
        End Function

        Public Shared Function BytesCut(ByVal b As Byte(), ByVal iLen As Integer) As Byte()
            If iLen < 0 OrElse iLen >= b.Length Then Return b
            Dim r(iLen - 1) As Byte
            Array.Copy(b, r, iLen)
            Return r
        End Function

        Public Shared Function TeeAlkuNolla(ByVal s As String, ByVal iLen As Integer) As String
            Return TeeEtuMerkki(s, "0", iLen)
        End Function

        Public Shared Function TeeEtuMerkki(ByVal s As String, ByVal c As String, ByVal iLen As Integer) As String
            Return If(s, "").PadLeft(iLen, CChar(c))
        End Function

        Public Shared Function TeeLoppuMerkki(ByVal s As String, ByVal c As String, ByVal iLen As Integer) As String
            Return If(s, "").PadRight(iLen, CChar(c))
        End Function

        Public Shared Function PoistaEtuMerkki(ByVal s As String, ByVal c As String) As String
            Return s.TrimStart(CChar(c))
        End Function

        ''' <summary>
        ''' Turns the terminal's DOS code page letters into Å Ä Ö å ä ö. iForced is taken for the
        ''' callers' sake; the DOS letters are the only conversion they need.
        ''' </summary>
        Public Shared Function EFT2Str(ByVal s As String, Optional ByVal iForced As Integer = 0) As String
            ' Both the byte read one to one and VB's Chr of it, as ConvertToDos writes it.
            Dim arrDos As Integer() = {&H8F, &H8E, &H99, &H86, &H84, &H94}
            For i As Integer = 0 To 5
                s = s.Replace(ChrW(arrDos(i)), "ÅÄÖåäö"(i)).Replace(Chr(arrDos(i)), "ÅÄÖåäö"(i))
            Next
            Return s
        End Function

        Public Shared Function Str2Xml(ByVal s As String) As String
            Return s.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("""", "&quot;").Replace("'", "&apos;")
        End Function
    End Class

    ''' <summary>
    ''' The terminal's tag list. Tags are BER tag bytes, given as bytes or as their hex text; the
    ''' encoding is handed to System.Formats.Asn1 with BER rules.
    ''' </summary>
    Public Class BER_TLV

        Private ReadOnly arrTags As New List(Of KeyValuePair(Of String, Byte()))

        Private Function IndexOf(ByVal sTag As String) As Integer
            Return arrTags.FindIndex(Function(o) String.Compare(o.Key, sTag, True) = 0)
        End Function

        Public Sub WriteTAG(ByVal bTag As Byte(), ByVal bValue As Byte())
            WriteTAG(GeneralConvert.Bytes2Hex(bTag), bValue)
        End Sub

        ''' <summary>
        ''' Adds the tag, or replaces the value of one already written.
        ''' </summary>
        Public Sub WriteTAG(ByVal sTag As String, ByVal bValue As Byte())
            Dim i As Integer = IndexOf(sTag)
            Dim oItem As New KeyValuePair(Of String, Byte())(UCase(sTag), If(bValue, New Byte() {}))
            If i < 0 Then arrTags.Add(oItem) Else arrTags(i) = oItem
        End Sub

        Public Function ReadTAG(ByVal sTag As String, ByRef bValue As Byte()) As Boolean
            Dim i As Integer = IndexOf(sTag)
            If i < 0 Then Return False
            bValue = arrTags(i).Value
            Return True
        End Function

        Public Function ReadTAG_Bytes(ByVal sTag As String) As Byte()
            Dim b As Byte() = Nothing
            ReadTAG(sTag, b)
            Return b
        End Function

        ''' <summary>
        ''' Big-endian value of 1 to 4 bytes, -1 when absent.
        ''' </summary>
        Public Function ReadTAG_Integer(ByVal sTag As String) As Integer
            Dim b As Byte() = Nothing
            If Not ReadTAG(sTag, b) OrElse b.Length < 1 OrElse b.Length > 4 Then Return -1
            Return GeneralConvert.Bytes2Int(b)
        End Function

        Public ReadOnly Property Count() As Integer
            Get
                Return arrTags.Count
            End Get
        End Property

        Public Sub DeleteTag(ByVal iIndex As Integer)
            arrTags.RemoveAt(iIndex)
        End Sub

        Private Shared Function Tag2Asn(ByVal sTag As String) As Asn1Tag
            ' The first byte holds the class and, below 31, the number; a number of 31 and up
            ' follows in base-128 bytes.
            Dim b As Byte() = GeneralConvert.Hex2Bytes(sTag)
            Dim iNumber As Integer = b(0) And &H1F
            If iNumber = &H1F Then
                iNumber = 0
                For i As Integer = 1 To b.Length - 1
                    iNumber = (iNumber << 7) Or (b(i) And &H7F)
                Next
            End If
            Return New Asn1Tag(CType(b(0) And &HC0, TagClass), iNumber, (b(0) And &H20) <> 0)
        End Function

        Private Shared Function Asn2Tag(ByVal oTag As Asn1Tag) As String
            Dim iFirst As Integer = CInt(oTag.TagClass) Or If(oTag.IsConstructed, &H20, 0)
            If oTag.TagValue < 31 Then Return GeneralConvert.Bytes2Hex(New Byte() {CByte(iFirst Or oTag.TagValue)})
            Dim arr As New List(Of Byte)
            Dim iNumber As Integer = oTag.TagValue
            arr.Insert(0, CByte(iNumber And &H7F))
            iNumber >>= 7
            While iNumber > 0
                arr.Insert(0, CByte((iNumber And &H7F) Or &H80))
                iNumber >>= 7
            End While
            arr.Insert(0, CByte(iFirst Or &H1F))
            Return GeneralConvert.Bytes2Hex(arr.ToArray)
        End Function

        ''' <summary>
        ''' Terminal tags such as 9F04 give a number under 31 in the long form, which the package
        ''' does not take: it encodes and decodes each tag in the short form, and the tag's own
        ''' bytes stand in front of the length and value.
        ''' </summary>
        Public Sub MessageGet(ByRef bMessage As Byte())
            Dim arr As New List(Of Byte)
            For Each oItem As KeyValuePair(Of String, Byte()) In arrTags
                Dim oWriter As New AsnWriter(AsnEncodingRules.BER)
                Dim oTag As Asn1Tag = Tag2Asn(oItem.Key)
                oWriter.WriteOctetString(oItem.Value, oTag)
                arr.AddRange(GeneralConvert.Hex2Bytes(oItem.Key))
                arr.AddRange(oWriter.Encode.Skip(Asn2Tag(oTag).Length \ 2))
            Next
            bMessage = arr.ToArray
        End Sub

        Public Sub MessagePut(ByVal bMessage As Byte())
            arrTags.Clear()
            Dim iPos As Integer = 0
            While iPos < bMessage.Length
                Dim iTagLen As Integer = 1
                If (bMessage(iPos) And &H1F) = &H1F Then
                    While (bMessage(iPos + iTagLen) And &H80) <> 0
                        iTagLen += 1
                    End While
                    iTagLen += 1
                End If
                Dim sTag As String = GeneralConvert.Bytes2Hex(bMessage.Skip(iPos).Take(iTagLen).ToArray)
                Dim oTag As Asn1Tag = Tag2Asn(sTag)
                Dim bShortTag As Byte() = GeneralConvert.Hex2Bytes(Asn2Tag(oTag))
                Dim oReader As New AsnReader(bShortTag.Concat(bMessage.Skip(iPos + iTagLen)).ToArray, AsnEncodingRules.BER)
                Dim oEncoded As ReadOnlyMemory(Of Byte) = oReader.ReadEncodedValue
                arrTags.Add(New KeyValuePair(Of String, Byte())(sTag, New AsnReader(oEncoded, AsnEncodingRules.BER).ReadOctetString(oTag)))
                iPos += iTagLen + oEncoded.Length - bShortTag.Length
            End While
        End Sub

        Public ReadOnly Property DebugMessage() As String
            Get
                Dim sb As New StringBuilder
                For Each oItem As KeyValuePair(Of String, Byte()) In arrTags
                    sb.Append(oItem.Key & " [" & oItem.Value.Length & "] " & GeneralConvert.Bytes2Hex(oItem.Value) & vbCrLf)
                Next
                Return sb.ToString
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Big-endian fields: 4-byte integers, and texts and byte strings behind a 4-byte length.
    ''' </summary>
    Public Class ByteArray

        Private ReadOnly arr As New List(Of Byte)

        Public Sub New()
        End Sub

        Public Sub New(ByVal bData As Byte())
            If bData IsNot Nothing Then arr.AddRange(bData)
        End Sub

        Public Sub Append(ByVal iValue As Integer)
            arr.AddRange(GeneralConvert.Int2Bytes(iValue))
        End Sub

        Public Sub AppendVar(ByVal sValue As String)
            Dim b As Byte() = GeneralConvert.String2Bytes(sValue)
            Append(b.Length)
            arr.AddRange(b)
        End Sub

        Public Function ArrayGet() As Byte()
            Return arr.ToArray
        End Function

        Public ReadOnly Property Len() As Integer
            Get
                Return arr.Count
            End Get
        End Property

        Private Function Take(ByRef iPos As Integer, ByVal iLen As Integer, ByVal bAdvance As Boolean) As Byte()
            If iLen < 0 OrElse iPos + iLen > arr.Count Then Throw New ArgumentOutOfRangeException("iPos")
            Dim b As Byte() = arr.GetRange(iPos, iLen).ToArray
            If bAdvance Then iPos += iLen
            Return b
        End Function

        Public Function ValueInt(ByRef iPos As Integer, ByVal bAdvance As Boolean) As Integer
            Return GeneralConvert.Bytes2Int(Take(iPos, 4, bAdvance))
        End Function

        Public Function ValueShort(ByRef iPos As Integer, ByVal bAdvance As Boolean) As Short
            Return GeneralConvert.Bytes2Short(Take(iPos, 2, bAdvance))
        End Function

        Public Function ValueByte(ByRef iPos As Integer, ByVal bAdvance As Boolean) As Byte
            Return Take(iPos, 1, bAdvance)(0)
        End Function

        ''' <summary>
        ''' A fixed-width text; the zero bytes and spaces that pad it are dropped.
        ''' </summary>
        Public Function ValueString(ByRef iPos As Integer, ByVal iLen As Integer, ByVal bAdvance As Boolean) As String
            Return GeneralConvert.Bytes2String(Take(iPos, iLen, bAdvance)).TrimEnd(ChrW(0), " "c)
        End Function

        Public Function ValueVarBytes(ByRef iPos As Integer, ByVal bAdvance As Boolean) As Byte()
            Dim iStart As Integer = iPos
            Dim b As Byte() = Take(iPos, ValueInt(iPos, True), True)
            If Not bAdvance Then iPos = iStart
            Return b
        End Function

        Public Function ValueVarString(ByRef iPos As Integer, ByVal bAdvance As Boolean) As String
            Return GeneralConvert.Bytes2String(ValueVarBytes(iPos, bAdvance))
        End Function
    End Class

    ''' <summary>
    ''' The terminal packet: type (1 byte), application type, command and status (2 bytes each),
    ''' the data's length (4 bytes) and the data. With ACUFrame, STX before it and ETX and an XOR
    ''' check byte after it.
    ''' </summary>
    Public Class ManCommand

        Public Enum ePacketType
            Neo_Packet = &H8
            Data_Packet = &H9
        End Enum

        Private Const STX As Byte = &H2
        Private Const ETX As Byte = &H3

        Public ApplicationType As Integer
        Public Command As Integer
        Public Status As Integer
        Public Data As Byte()
        Public PacketType As ePacketType = ePacketType.Neo_Packet
        Public ACUFrame As Boolean

        Public Function PacketGet() As Byte()
            Dim oBytes As New List(Of Byte)
            oBytes.Add(CByte(PacketType))
            For Each iValue As Integer In {ApplicationType, Command, Status}
                oBytes.AddRange(GeneralConvert.Int2Bytes(iValue).Skip(2))
            Next
            Dim bData As Byte() = If(Data, New Byte() {})
            oBytes.AddRange(GeneralConvert.Int2Bytes(bData.Length))
            oBytes.AddRange(bData)
            If Not ACUFrame Then Return oBytes.ToArray
            oBytes.Add(ETX)
            oBytes.Add(Check(oBytes, 0, oBytes.Count))
            oBytes.Insert(0, STX)
            Return oBytes.ToArray
        End Function

        Private Shared Function Check(ByVal b As IList(Of Byte), ByVal iStart As Integer, ByVal iCount As Integer) As Byte
            Dim x As Byte = 0
            For i As Integer = iStart To iStart + iCount - 1
                x = x Xor b(i)
            Next
            Return x
        End Function

        ''' <summary>
        ''' Throws when the packet, or its frame, does not decode.
        ''' </summary>
        Public Sub PacketSet(ByVal bPacket As Byte())
            Dim iStart As Integer = 0
            Dim iEnd As Integer = bPacket.Length
            If ACUFrame Then
                If bPacket.Length < 3 OrElse bPacket(0) <> STX OrElse bPacket(iEnd - 2) <> ETX OrElse Check(bPacket, 1, iEnd - 2) <> bPacket(iEnd - 1) Then
                    Throw New FormatException("Bad ACU frame")
                End If
                iStart = 1
                iEnd -= 2
            End If
            Dim oBytes As New ByteArray(bPacket.Skip(iStart).Take(iEnd - iStart).ToArray)
            Dim iPos As Integer = 0
            PacketType = oBytes.ValueByte(iPos, True)
            ApplicationType = oBytes.ValueShort(iPos, True) And &HFFFF
            Command = oBytes.ValueShort(iPos, True) And &HFFFF
            Status = oBytes.ValueShort(iPos, True) And &HFFFF
            Data = oBytes.ValueVarBytes(iPos, True)
            If iPos <> oBytes.Len Then Throw New FormatException("Bytes after the packet")
        End Sub
    End Class

End Namespace
