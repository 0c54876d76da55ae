' Encodes and decodes two order-category messages deriving from MsgEurexETIBase: a trading session
' event and a trade notification status. InitMessageData clears the fields, BuildMessageBytes
' writes a header and then the body into a MemoryStream, ParseMessageBytes reads the same fields
' back in the same order, and BuildMessageXML renders the header and fields as one XML element.
' Both use the RBC header helpers, the session event in their ME form. Neither overrides
' UsesMsgSeqNum, so both keep whatever MsgEurexETIBase returns.
Imports System.Xml
Imports T4.Messages.MsgSpec
Imports T4.Utils.BitFieldUtils
Imports System.Text

#Region "Order Flow Messages"

''' <summary>
''' Session event body: MarketSegmentID, a local market date, the event code, a 16-byte
''' RefApplLastMsgID, then 7 pad bytes. The layout is the same for all listed versions.
''' </summary>
<CLSCompliant(False)> _
Public Class MsgEurexETITradingSessionEvent
    Inherits MsgEurexETIBase

    Public MarketSegmentID As Int32?
    Public TradeDate As UInt32?
    Public TradSesEvent As Byte?

    ''' <summary>
    ''' Raw bytes, left Nothing until they are set or parsed; the build writes them into a field of
    ''' width 16.
    ''' </summary>
    Public RefApplLastMsgID() As Byte
    Public Sub New()
        MyBase.New(MessageType.EurexETITradingSessionEvent, MessageCategory.Order)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, _
                    ByVal pbData() As Byte)
        MyBase.New(MessageType.EurexETITradingSessionEvent, MessageCategory.Order, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()

        MarketSegmentID = CType(Nothing, Int32?)        ' (*PNT_NUM) Singed Integer
        TradeDate = CType(Nothing, UInt32?)             ' (*PNT_NUM) Micro unsigned Integer
        TradSesEvent = CType(Nothing, Byte?)            ' (*PNT_NUM) Unsigned char
        RefApplLastMsgID = Nothing
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim lmsBlock As New IO.MemoryStream
        Dim lbwWriter As New IO.BinaryWriter(lmsBlock, System.Text.Encoding.UTF8)

        Select Case MessageVersion
            Case 1, 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100
                WriteRBCHeaderME(lbwWriter)
                ETIWriteInt32(lbwWriter, MarketSegmentID)
                ' TradeDate goes through the local-market-date helpers rather than the plain
                ' UInt32 ones, on both the build and the parse side.
                ETIWriteLocalMktDate(lbwWriter, TradeDate)
                ETIWriteUInt8(lbwWriter, TradSesEvent)
                ' The width 16 must match ETIReadData in ParseMessageBytes so that the trailing
                ' pad lines up.
                ETIWriteData(lbwWriter, RefApplLastMsgID, 16)
                ETIWritePad(lbwWriter, 7)
        End Select

        Return lmsBlock.ToArray()

    End Function


    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        Dim lmsBlock As New IO.MemoryStream(pbData)
        Dim lbrReader As New IO.BinaryReader(lmsBlock, System.Text.Encoding.UTF8)

        ' Reads in write order; an unlisted version reads nothing and leaves the fields as they
        ' were.
        Select Case MessageVersion
            Case 1, 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100
                ReadRBCHeaderME(lbrReader)
                MarketSegmentID = ETIReadInt32(lbrReader)
                TradeDate = ETIReadLocalMktDate(lbrReader)
                TradSesEvent = ETIReadUInt8(lbrReader)
                RefApplLastMsgID = ETIReadData(lbrReader, 16)
                ETIReadPad(lbrReader, 7)
        End Select

    End Sub

    Protected Overrides Function BuildMessageXML() As String

        Dim lxdMessageDoc As New XmlDocument
        Dim lxnMessageNode As XmlNode

        lxnMessageNode = lxdMessageDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        lxdMessageDoc.AppendChild(lxnMessageNode)

        ' Uses the ME form of the RBC header trace, matching WriteRBCHeaderME and ReadRBCHeaderME.
        TraceRBCHeaderME(lxnMessageNode)

        XMLUtil.SaveAttribute(lxnMessageNode, "MarketSegmentID", MarketSegmentID)
        XMLUtil.SaveAttribute(lxnMessageNode, "TradeDate", TradeDate)
        XMLUtil.SaveAttribute(lxnMessageNode, "TradSesEvent", TradSesEvent)
        XMLUtil.SaveAttribute(lxnMessageNode, "RefApplLastMsgID", RefApplLastMsgID)

        Return lxnMessageNode.OuterXml

    End Function

End Class


''' <summary>
''' Trade notification status: an RBC header, one TradSesEvent byte and 7 pad bytes.
''' </summary>
<CLSCompliant(False)> _
Public Class MsgEurexETITradeNotificationStatus
    Inherits MsgEurexETIBase

    Public TradSesEvent As Byte?

    Public Sub New()
        MyBase.New(MessageType.EurexETITradeNotificationStatus, MessageCategory.Order)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, _
                    ByVal pbData() As Byte)
        MyBase.New(MessageType.EurexETITradeNotificationStatus, MessageCategory.Order, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()

        TradSesEvent = CType(Nothing, Byte?)            ' (*PNT_NUM) Unsigned char
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim lmsBlock As New IO.MemoryStream
        Dim lbwWriter As New IO.BinaryWriter(lmsBlock, System.Text.Encoding.UTF8)

        Select Case MessageVersion
            ' Version 1 and the later versions run identical steps, so every listed version
            ' produces the same bytes; an unlisted version gives an empty array.
            Case 1
                WriteRBCHeader(lbwWriter)
                ETIWriteUInt8(lbwWriter, TradSesEvent)
                ETIWritePad(lbwWriter, 7)
            Case 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100
                WriteRBCHeader(lbwWriter)
                ETIWriteUInt8(lbwWriter, TradSesEvent)
                ETIWritePad(lbwWriter, 7)
        End Select

        Return lmsBlock.ToArray()

    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        Dim lmsBlock As New IO.MemoryStream(pbData)
        Dim lbrReader As New IO.BinaryReader(lmsBlock, System.Text.Encoding.UTF8)

        Select Case MessageVersion
            ' Same split as in BuildMessageBytes, with identical reads in each branch.
            Case 1
                ReadRBCHeader(lbrReader)
                TradSesEvent = ETIReadUInt8(lbrReader)
                ETIReadPad(lbrReader, 7)
            Case 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100
                ReadRBCHeader(lbrReader)
                TradSesEvent = ETIReadUInt8(lbrReader)
                ETIReadPad(lbrReader, 7)
        End Select

    End Sub

    Protected Overrides Function BuildMessageXML() As String

        Dim lxdMessageDoc As New XmlDocument
        Dim lxnMessageNode As XmlNode

        lxnMessageNode = lxdMessageDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        lxdMessageDoc.AppendChild(lxnMessageNode)

        TraceRBCHeader(lxnMessageNode)

        XMLUtil.SaveAttribute(lxnMessageNode, "TradSesEvent", TradSesEvent)

        Return lxnMessageNode.OuterXml

    End Function

End Class

#End Region
