' Defines two wire forms of a per-contract skew reply. Each holds exchange and contract
' identifiers, a delayed flag, a market mode, strike details and a list of expiries whose base
' knots map a cash level to an optional volatility. Each class turns its fields into bytes, parses
' them back in the same order, and renders an XML view. MsgContractSkew uses the base class's
' short-string, boolean and sized-integer helpers, sends cash levels as invariant text and
' branches on MessageVersion when parsing, while MsgContractSkew2 uses plain BinaryWriter
' primitives with no version checks. Both can be seeded from a MsgContractSkewSubscribe, copying
' its exchange and contract identifiers.
Option Explicit On
Option Strict On
Option Infer On

Imports System
Imports System.Collections.Generic
Imports System.IO
Imports System.Xml

Public Class MsgContractSkew : Inherits Message

    ''' <summary>
    ''' Version stamped on built messages; ParseMessageBytes reads the expiry block only from
    ''' version 4 and StrikeDetails only above 4.
    ''' </summary>
    Private Const mciMessageVersion As Short = 5

    Public ExchangeID As String
    Public ContractID As String
    Public Delayed As Boolean
    Public Mode As MarketMode
    Public StrikeDetails As String

    Public Expiries As List(Of Expiry)

    Sub New()
        MyBase.New(MessageType.ContractSkew, MessageCategory.Depth, mciMessageVersion)
    End Sub

    ''' <summary>
    ''' Rebuilds a received message; the received version is passed with the current one so
    ''' ParseMessageBytes can branch on MessageVersion.
    ''' </summary>
    Sub New(piMessageVersion As Short, pbData As Byte())
        MyBase.New(MessageType.ContractSkew, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

    ''' <summary>
    ''' Builds a reply to a subscription request: identifiers come from the request, the expiry list
    ''' starts empty for the caller to fill, and StrikeDetails is not set here.
    ''' </summary>
    Sub New(poMessage As MsgContractSkewSubscribe, pbDelayed As Boolean, penMode As MarketMode)
        MyBase.New(MessageType.ContractSkew, MessageCategory.Depth, mciMessageVersion)

        ExchangeID = poMessage.ExchangeID
        ContractID = poMessage.ContractID
        Delayed = pbDelayed
        Mode = penMode
        Expiries = New List(Of Expiry)
    End Sub

    Protected Overrides Sub InitMessageData()
        ExchangeID = ""
        ContractID = ""
        Delayed = False
        ' Nothing for an enum gives its zero value.
        Mode = Nothing
        Expiries = New List(Of Expiry)
        StrikeDetails = ""
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim moStream As New MemoryStream()
        Dim moWriter As New BinaryWriter(moStream, System.Text.Encoding.UTF8)

        WriteShortString(moWriter, ExchangeID)
        WriteShortString(moWriter, ContractID)
        WriteBoolean(moWriter, Delayed)
        ' Mode and ExpiryType are written at IntSize.Byte width and read back at the same width.
        WriteInt(moWriter, CInt(Mode), IntSize.Byte)
        ' Reserved Int32 of zero, read and discarded by ParseMessageBytes; the expiry count
        ' follows it.
        moWriter.Write(0)
        moWriter.Write(Expiries.Count)

        For Each moExpiry As Expiry In Expiries
            ' ExpiryDate is an Integer, so this writes 4 bytes matched by ReadInt32 on parse; both
            ' DateTimes travel as Ticks, 8 bytes each.
            moWriter.Write(moExpiry.ExpiryDate)
            WriteInt(moWriter, CInt(moExpiry.ExpiryType), IntSize.Byte)
            moWriter.Write(moExpiry.TradeDate.Ticks)
            moWriter.Write(moExpiry.Time.Ticks)
            moWriter.Write(moExpiry.TimeInYears)
            ' Written as invariant round-trip text, so parsing it back does not depend on the
            ' machine's culture and gives back the same Double.
            WriteShortString(moWriter, moExpiry.UnderlyingCash.ToString("R", Globalization.NumberFormatInfo.InvariantInfo))

            ' Skip any sentinel "no volatility" values (65535)
            Dim vol_thresh As Double = 6.5535
            ' Filtered copy keyed by cash, so knots go out in ascending cash order.
            ' GetValueOrDefault turns a missing vol into 0, which is under the threshold, so null
            ' vols are kept and sent; e.g. 0.25 is kept, while 6.5535 or more is dropped.
            Dim baseKnots As New SortedDictionary(Of Double, Double?)
            For Each kvp In moExpiry.BaseKnots
                If kvp.Value.GetValueOrDefault() < vol_thresh Then
                    baseKnots(kvp.Key) = kvp.Value
                End If
            Next

            ' Count of the filtered knots, not of moExpiry.BaseKnots, so the reader loops over
            ' exactly the pairs that follow.
            moWriter.Write(baseKnots.Count)

            For Each kvp In baseKnots
                ' Cash key as invariant round-trip text, like UnderlyingCash; WriteVolatility
                ' carries the nullable vol and pairs with ReadVolatility on parse.
                WriteShortString(moWriter, kvp.Key.ToString("R", Globalization.NumberFormatInfo.InvariantInfo))
                WriteVolatility(moWriter, kvp.Value)
            Next
        Next

        ' StrikeDetails is always written last; a version 4 reader never reaches it and uses an
        ' empty string.
        WriteString(moWriter, StrikeDetails)

        Return moStream.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        Dim moStream As New MemoryStream(pbData)
        Dim moReader As New BinaryReader(moStream, System.Text.Encoding.UTF8)

        ' A fresh list, so parsing into a reused instance does not append to earlier expiries.
        Expiries = New List(Of Expiry)

        ExchangeID = ReadShortString(moReader)
        ContractID = ReadShortString(moReader)
        Delayed = ReadBoolean(moReader)
        Mode = CType(ReadInt(moReader, IntSize.Byte), MarketMode)

        Dim numExpiries As Integer
        Dim moExpiry As Expiry

        ' Below version 4 there is no expiry block: Expiries stays empty and StrikeDetails keeps
        ' whatever value it already had.
        If MessageVersion >= 4 Then
            ' Skips the reserved Int32 written before the expiry count.
            moReader.ReadInt32()

            numExpiries = moReader.ReadInt32()

            For i As Integer = 0 To numExpiries - 1
                moExpiry = New Expiry()
                Expiries.Add(moExpiry)

                moExpiry.ExpiryDate = moReader.ReadInt32()
                moExpiry.ExpiryType = CType(ReadInt(moReader, IntSize.Byte), SkewExpiryType)
                moExpiry.TradeDate = New DateTime(moReader.ReadInt64())
                moExpiry.Time = New DateTime(moReader.ReadInt64())
                moExpiry.TimeInYears = moReader.ReadDouble()

                ' do not store in moReader.ReadDouble() so that precision is not lost
                moExpiry.UnderlyingCash = Double.Parse(ReadShortString(moReader), Globalization.NumberStyles.Any, Globalization.NumberFormatInfo.InvariantInfo)

                ' Knots go in with Add, which throws on a duplicate cash key; the writer sends
                ' each key once because it writes from a dictionary.
                Dim pointCount As Integer = moReader.ReadInt32()
                For j = 0 To pointCount - 1
                    ' do not store in moReader.ReadDouble() so that precision is not lost
                    Dim cash As Double = Double.Parse(ReadShortString(moReader), Globalization.NumberStyles.Any, Globalization.NumberFormatInfo.InvariantInfo)
                    Dim vol As Double? = ReadVolatility(moReader)

                    moExpiry.BaseKnots.Add(cash, vol)
                Next
            Next

            ' Only versions above 4 carry StrikeDetails after the expiries; a version 4 payload
            ' ends with the last expiry.
            If MessageVersion > 4 Then
                StrikeDetails = ReadString(moReader)
            Else
                StrikeDetails = ""
            End If
        End If

    End Sub

    ''' <summary>
    ''' One element named after the message type, one Expiry child per expiry and one BaseKnot child
    ''' per knot, with values formatted by XMLUtil.SaveAttribute.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim doc As New XmlDocument()
        Dim node As XmlNode

        node = doc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        doc.AppendChild(node)

        XMLUtil.SaveAttribute(node, "ExchangeID", ExchangeID)
        XMLUtil.SaveAttribute(node, "ContractID", ContractID)
        XMLUtil.SaveAttribute(node, "Delayed", Delayed)
        XMLUtil.SaveAttribute(node, "Mode", Mode.ToString())
        XMLUtil.SaveAttribute(node, "StrikeDetails", StrikeDetails)

        For Each expiry In Expiries
            Dim expiryNode As XmlNode = doc.CreateNode(XmlNodeType.Element, "Expiry", "")
            node.AppendChild(expiryNode)

            XMLUtil.SaveAttribute(expiryNode, "ExpiryDate", expiry.ExpiryDate)
            XMLUtil.SaveAttribute(expiryNode, "ExpiryType", expiry.ExpiryType.ToString())
            XMLUtil.SaveAttribute(expiryNode, "TradeDate", expiry.TradeDate)
            XMLUtil.SaveAttribute(expiryNode, "Time", expiry.Time)
            XMLUtil.SaveAttribute(expiryNode, "TimeInYears", expiry.TimeInYears)
            XMLUtil.SaveAttribute(expiryNode, "UnderlyingCash", expiry.UnderlyingCash)

            For Each kvp In expiry.BaseKnots
                Dim knotNode As XmlNode = doc.CreateNode(XmlNodeType.Element, "BaseKnot", "")
                expiryNode.AppendChild(knotNode)

                XMLUtil.SaveAttribute(knotNode, "Cash", kvp.Key)
                XMLUtil.SaveAttribute(knotNode, "Vol", kvp.Value)
            Next
        Next

        Return node.OuterXml
    End Function

    ''' <summary>
    ''' One expiry of the skew; BaseKnots is created with each instance and stays sorted by cash.
    ''' </summary>
    Public Class Expiry
        Public ExpiryDate As Integer
        Public ExpiryType As SkewExpiryType
        Public TradeDate As DateTime
        Public Time As DateTime
        Public TimeInYears As Double
        Public UnderlyingCash As Double

        Public BaseKnots As New SortedDictionary(Of Double, Double?)

        ''' <summary>
        ''' Returns True at the first mismatch in ExpiryDate, ExpiryType, TradeDate, knot count, a
        ''' missing cash key or a differing vol; Time, TimeInYears and UnderlyingCash are not
        ''' compared. With equal counts, finding every key of this side in the other means both hold
        ''' the same key set.
        ''' </summary>
        Public Function IsDifferent(poOther As Expiry) As Boolean

            If ExpiryDate <> poOther.ExpiryDate Then Return True
            If ExpiryType <> poOther.ExpiryType Then Return True
            If Date.Compare(TradeDate, poOther.TradeDate) <> 0 Then Return True

            If BaseKnots.Count <> poOther.BaseKnots.Count Then Return True

            For Each baseKnot In BaseKnots
                Dim vol As Double?
                If poOther.BaseKnots.TryGetValue(baseKnot.Key, vol) = False Then Return True
                ' Nullable.Equals treats two Nothing vols as equal and Nothing against a value as
                ' different.
                If Not Nullable.Equals(baseKnot.Value, vol) Then Return True
            Next

            Return False

        End Function
    End Class

End Class

''' <summary>
''' Same content as MsgContractSkew in a plainer layout: BinaryWriter primitives throughout, 4-byte
''' Mode and ExpiryType, 8-byte doubles, no reserved field and no version branches.
''' </summary>
Public Class MsgContractSkew2 : Inherits Message

    Private Const mciMessageVersion As Short = 1

    Public ExchangeID As String
    Public ContractID As String
    Public Delayed As Boolean
    Public Mode As MarketMode
    Public StrikeDetails As String

    Public Expiries As List(Of Expiry)

    Sub New()
        MyBase.New(MessageType.ContractSkew2, MessageCategory.Depth, mciMessageVersion)
    End Sub

    Sub New(piMessageVersion As Short, pbData As Byte())
        MyBase.New(MessageType.ContractSkew2, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

    Sub New(poMessage As MsgContractSkewSubscribe, pbDelayed As Boolean, penMode As MarketMode)
        MyBase.New(MessageType.ContractSkew2, MessageCategory.Depth, mciMessageVersion)

        ExchangeID = poMessage.ExchangeID
        ContractID = poMessage.ContractID
        Delayed = pbDelayed
        Mode = penMode
        Expiries = New List(Of Expiry)
    End Sub

    Protected Overrides Sub InitMessageData()
        ExchangeID = ""
        ContractID = ""
        Delayed = False
        Mode = Nothing
        Expiries = New List(Of Expiry)
        StrikeDetails = ""
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim moStream As New MemoryStream()
        Dim moWriter As New BinaryWriter(moStream, System.Text.Encoding.UTF8)

        ' BinaryWriter.Write(String) emits a 7-bit length prefix then UTF-8 bytes and throws on
        ' Nothing, so ExchangeID, ContractID and StrikeDetails must be set before building.
        moWriter.Write(ExchangeID)
        moWriter.Write(ContractID)
        moWriter.Write(Delayed)
        moWriter.Write(CInt(Mode))
        moWriter.Write(Expiries.Count)

        For Each moExpiry As Expiry In Expiries
            moWriter.Write(moExpiry.ExpiryDate)
            moWriter.Write(CInt(moExpiry.ExpiryType))
            moWriter.Write(moExpiry.TradeDate.Ticks)
            moWriter.Write(moExpiry.Time.Ticks)
            moWriter.Write(moExpiry.TimeInYears)
            ' Raw 8-byte doubles round-trip exactly, so no text form is used here.
            moWriter.Write(moExpiry.UnderlyingCash)

            ' Knots with no vol are dropped, so kvp.Value.Value below always has a value and the
            ' reader can take every vol as present.
            Dim baseKnots As New SortedDictionary(Of Double, Double?)
            For Each kvp In moExpiry.BaseKnots
                If kvp.Value IsNot Nothing Then
                    baseKnots(kvp.Key) = kvp.Value
                End If
            Next

            moWriter.Write(baseKnots.Count)

            For Each kvp In baseKnots
                moWriter.Write(kvp.Key)
                moWriter.Write(kvp.Value.Value)
            Next
        Next

        moWriter.Write(StrikeDetails)

        Return moStream.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        Dim moStream As New MemoryStream(pbData)
        Dim moReader As New BinaryReader(moStream, System.Text.Encoding.UTF8)

        Expiries = New List(Of Expiry)

        ExchangeID = moReader.ReadString()
        ContractID = moReader.ReadString()
        Delayed = moReader.ReadBoolean()
        Mode = CType(moReader.ReadInt32(), MarketMode)

        ' The count follows Mode directly, with no reserved Int32 before it.
        Dim numExpiries As Integer = moReader.ReadInt32()

        For i As Integer = 0 To numExpiries - 1
            Dim moExpiry As New Expiry()
            Expiries.Add(moExpiry)

            moExpiry.ExpiryDate = moReader.ReadInt32()
            moExpiry.ExpiryType = CType(moReader.ReadInt32(), SkewExpiryType)
            moExpiry.TradeDate = New DateTime(moReader.ReadInt64())
            moExpiry.Time = New DateTime(moReader.ReadInt64())
            moExpiry.TimeInYears = moReader.ReadDouble()
            moExpiry.UnderlyingCash = moReader.ReadDouble()

            Dim pointCount As Integer = moReader.ReadInt32()
            For j = 0 To pointCount - 1
                Dim cash As Double = moReader.ReadDouble()
                ' Every vol read back is non-null because the writer sends only knots that have
                ' one.
                Dim vol As Double? = moReader.ReadDouble()

                moExpiry.BaseKnots.Add(cash, vol)
            Next
        Next

        StrikeDetails = moReader.ReadString()
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim doc As New XmlDocument()
        Dim node As XmlNode

        node = doc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        doc.AppendChild(node)

        XMLUtil.SaveAttribute(node, "ExchangeID", ExchangeID)
        XMLUtil.SaveAttribute(node, "ContractID", ContractID)
        XMLUtil.SaveAttribute(node, "Delayed", Delayed)
        XMLUtil.SaveAttribute(node, "Mode", Mode.ToString())
        XMLUtil.SaveAttribute(node, "StrikeDetails", StrikeDetails)

        For Each expiry In Expiries
            Dim expiryNode As XmlNode = doc.CreateNode(XmlNodeType.Element, "Expiry", "")
            node.AppendChild(expiryNode)

            XMLUtil.SaveAttribute(expiryNode, "ExpiryDate", expiry.ExpiryDate)
            XMLUtil.SaveAttribute(expiryNode, "ExpiryType", expiry.ExpiryType.ToString())
            XMLUtil.SaveAttribute(expiryNode, "TradeDate", expiry.TradeDate)
            XMLUtil.SaveAttribute(expiryNode, "Time", expiry.Time)
            XMLUtil.SaveAttribute(expiryNode, "TimeInYears", expiry.TimeInYears)
            XMLUtil.SaveAttribute(expiryNode, "UnderlyingCash", expiry.UnderlyingCash)

            For Each kvp In expiry.BaseKnots
                Dim knotNode As XmlNode = doc.CreateNode(XmlNodeType.Element, "BaseKnot", "")
                expiryNode.AppendChild(knotNode)

                XMLUtil.SaveAttribute(knotNode, "Cash", kvp.Key)
                XMLUtil.SaveAttribute(knotNode, "Vol", kvp.Value)
            Next
        Next

        Return node.OuterXml
    End Function

    Public Class Expiry
        Public ExpiryDate As Integer
        Public ExpiryType As SkewExpiryType
        Public TradeDate As DateTime
        Public Time As DateTime
        Public TimeInYears As Double
        Public UnderlyingCash As Double

        Public BaseKnots As New SortedDictionary(Of Double, Double?)

        Public Function IsDifferent(poOther As Expiry) As Boolean

            If ExpiryDate <> poOther.ExpiryDate Then Return True
            If ExpiryType <> poOther.ExpiryType Then Return True
            If Date.Compare(TradeDate, poOther.TradeDate) <> 0 Then Return True

            If BaseKnots.Count <> poOther.BaseKnots.Count Then Return True

            For Each baseKnot In BaseKnots
                Dim vol As Double?
                If poOther.BaseKnots.TryGetValue(baseKnot.Key, vol) = False Then Return True
                ' Lifted <> yields Nothing when either vol is Nothing and If treats that as False,
                ' so a missing vol on one side is not counted as a difference; parsed data never
                ' holds one.
                If baseKnot.Value <> vol Then Return True
            Next

            Return False

        End Function
    End Class

End Class
