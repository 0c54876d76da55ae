Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Math

#Region "Request and Response"

''' <summary>
''' In a quote request the regulatory fields exist only in versions 1 and 2, and the compliance
''' text only from version 25. ComplianceID exists only in versions 25 to 50.
''' </summary>
<CLSCompliant(False)>
Public Class MsgEurexETIQuoteRequest
    Inherits MsgEurexETIBase

    Public SecurityID As Long?
    Public MarketSegmentID As Integer?
    Public OrderQty As Double?
    Public Side As Byte?
    Public RegulatoryText As String
    Public ComplianceText As String
    Public RegulatoryID As UInteger?
    Public ComplianceID As ULong?

    Sub New()
        MyBase.New(MessageType.EurexETIQuoteRequest, MessageCategory.Order)
    End Sub

    Sub New(piMessageVersion As Int16, pbData As Byte())
        MyBase.New(MessageType.EurexETIQuoteRequest, MessageCategory.Order, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
        SecurityID = Nothing
        MarketSegmentID = Nothing
        OrderQty = Nothing
        Side = Nothing
        RegulatoryText = Nothing
        ComplianceText = Nothing
        RegulatoryID = Nothing
        ComplianceID = Nothing
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim vstream As New MemoryStream
        Dim vwriter As New BinaryWriter(vstream, Encoding.UTF8)
        ' There is no Case Else, so an unlisted version returns an empty array.
        Select Case Me.MessageVersion
            Case CType(1, Short)
                Me.WriteRequestHeader(vwriter)
                ETIWriteInt64(vwriter, Me.SecurityID)
                ETIWriteInt32(vwriter, Me.MarketSegmentID)
                ETIWriteQty(vwriter, Me.OrderQty)
                ETIWriteUInt8(vwriter, Me.Side)
                ETIWriteString(vwriter, Me.RegulatoryText, 20)
                ETIWritePad(vwriter, 3)

            Case CType(2, Short)
                Me.WriteRequestHeader(vwriter)
                ETIWriteInt64(vwriter, Me.SecurityID)
                ETIWriteInt32(vwriter, Me.MarketSegmentID)
                ETIWriteQty(vwriter, Me.OrderQty)
                ' Version 2 inserts RegulatoryID ahead of Side and widens the trailing pad
                ' from 3 to 7. That gives 4 + 1 + 20 + 7 = 32 bytes after the quantity,
                ' against 1 + 20 + 3 = 24 in version 1.
                ETIWriteUInt32(vwriter, Me.RegulatoryID)
                ETIWriteUInt8(vwriter, Me.Side)
                ETIWriteString(vwriter, Me.RegulatoryText, 20)
                ETIWritePad(vwriter, 7)

            Case CType(25, Short), CType(30, Short), CType(40, Short), CType(50, Short)
                Me.WriteRequestHeader(vwriter)
                ETIWriteInt64(vwriter, Me.SecurityID)
                ' Versions 25 to 50 place ComplianceID straight after SecurityID. Versions 60
                ' and 61 leave it out, so a value set for them is not sent.
                ETIWriteUInt64(vwriter, Me.ComplianceID)
                ETIWriteInt32(vwriter, Me.MarketSegmentID)
                ETIWriteQty(vwriter, Me.OrderQty)
                ETIWriteUInt8(vwriter, Me.Side)
                ETIWriteString(vwriter, Me.ComplianceText, 20)
                ETIWritePad(vwriter, 3)

            Case CType(60, Short), CType(61, Short)
                Me.WriteRequestHeader(vwriter)
                ETIWriteInt64(vwriter, Me.SecurityID)
                ETIWriteInt32(vwriter, Me.MarketSegmentID)
                ETIWriteQty(vwriter, Me.OrderQty)
                ETIWriteUInt8(vwriter, Me.Side)
                ETIWriteString(vwriter, Me.ComplianceText, 20)
                ETIWritePad(vwriter, 3)

            Case CType(70, Short), CType(71, Short), CType(80, Short), CType(81, Short), CType(90, Short), CType(91, Short), CType(100, Short), CType(101, Short), CType(110, Short), CType(111, Short), CType(120, Short), CType(121, Short), CType(130, Short), CType(131, Short), CType(140, Short)
                Me.WriteRequestHeader(vwriter)
                ETIWriteInt64(vwriter, Me.SecurityID)
                ' From version 70 OrderQty comes before MarketSegmentID, and the trailing pad
                ' is 7 bytes rather than 3.
                ETIWriteQty(vwriter, Me.OrderQty)
                ETIWriteInt32(vwriter, Me.MarketSegmentID)
                ETIWriteUInt8(vwriter, Me.Side)
                ETIWriteString(vwriter, Me.ComplianceText, 20)
                ETIWritePad(vwriter, 7)

        End Select

        Return vstream.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData As Byte())
        Dim vstream As New MemoryStream(pbData)
        Dim vreader As New BinaryReader(vstream, Encoding.UTF8)
        ' Each Case must read the same fields, widths and pads in the same order as the
        ' matching Case in BuildMessageBytes. Otherwise every later field is read at the wrong
        ' offset.
        Select Case Me.MessageVersion
            Case CType(1, Short)
                Me.ReadRequestHeader(vreader)
                Me.SecurityID = ETIReadInt64(vreader)
                Me.MarketSegmentID = ETIReadInt32(vreader)
                Me.OrderQty = ETIReadQty(vreader)
                Me.Side = ETIReadUInt8(vreader)
                Me.RegulatoryText = ETIReadString(vreader, 20)
                ETIReadPad(vreader, 3)

            Case CType(2, Short)
                Me.ReadRequestHeader(vreader)
                Me.SecurityID = ETIReadInt64(vreader)
                Me.MarketSegmentID = ETIReadInt32(vreader)
                Me.OrderQty = ETIReadQty(vreader)
                Me.RegulatoryID = ETIReadUInt32(vreader)
                Me.Side = ETIReadUInt8(vreader)
                Me.RegulatoryText = ETIReadString(vreader, 20)
                ETIReadPad(vreader, 7)

            Case CType(25, Short), CType(30, Short), CType(40, Short), CType(50, Short)
                Me.ReadRequestHeader(vreader)
                Me.SecurityID = ETIReadInt64(vreader)
                Me.ComplianceID = ETIReadUInt64(vreader)
                Me.MarketSegmentID = ETIReadInt32(vreader)
                Me.OrderQty = ETIReadQty(vreader)
                Me.Side = ETIReadUInt8(vreader)
                Me.ComplianceText = ETIReadString(vreader, 20)
                ETIReadPad(vreader, 3)

            Case CType(60, Short), CType(61, Short)
                Me.ReadRequestHeader(vreader)
                Me.SecurityID = ETIReadInt64(vreader)
                Me.MarketSegmentID = ETIReadInt32(vreader)
                Me.OrderQty = ETIReadQty(vreader)
                Me.Side = ETIReadUInt8(vreader)
                Me.ComplianceText = ETIReadString(vreader, 20)
                ETIReadPad(vreader, 3)

            Case CType(70, Short), CType(71, Short), CType(80, Short), CType(81, Short), CType(90, Short), CType(91, Short), CType(100, Short), CType(101, Short), CType(110, Short), CType(111, Short), CType(120, Short), CType(121, Short), CType(130, Short), CType(131, Short), CType(140, Short)
                Me.ReadRequestHeader(vreader)
                Me.SecurityID = ETIReadInt64(vreader)
                Me.OrderQty = ETIReadQty(vreader)
                Me.MarketSegmentID = ETIReadInt32(vreader)
                Me.Side = ETIReadUInt8(vreader)
                Me.ComplianceText = ETIReadString(vreader, 20)
                ETIReadPad(vreader, 7)

        End Select

    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim vDoc As New XmlDocument
        Dim vNode As XmlNode = vDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
        vDoc.AppendChild(vNode)
        TraceRequestHeader(vNode)
        XMLUtil.SaveAttribute(vNode, "SecurityID", Me.SecurityID)
        XMLUtil.SaveAttribute(vNode, "MarketSegmentID", Me.MarketSegmentID)
        XMLUtil.SaveAttribute(vNode, "OrderQty", Me.OrderQty)
        ' Regulatory and compliance attributes are all traced for every version. Parsing sets
        ' only those the version carries.
        XMLUtil.SaveAttribute(vNode, "RegulatoryID", Me.RegulatoryID)
        XMLUtil.SaveAttribute(vNode, "ComplianceID", Me.ComplianceID)
        XMLUtil.SaveAttribute(vNode, "Side", Me.Side)
        XMLUtil.SaveAttribute(vNode, "RegulatoryText", Me.RegulatoryText)
        XMLUtil.SaveAttribute(vNode, "ComplianceText", Me.ComplianceText)
        Return vNode.OuterXml
    End Function

    Public Overrides ReadOnly Property UsesMsgSeqNum() As Boolean
        Get
            Return True
        End Get
    End Property

End Class

''' <summary>
''' A quote request response is a header followed by one UTC timestamp held in ExecID. Every
''' listed version, version 1 included, writes the same two items.
''' </summary>
<CLSCompliant(False)>
Public Class MsgEurexETIQuoteRequestResponse
    Inherits MsgEurexETIBase

    Public ExecID As Date?

    Sub New()
        MyBase.New(MessageType.EurexETIQuoteRequestResponse, MessageCategory.Order)
    End Sub

    Sub New(piMessageVersion As Int16, pbData As Byte())
        MyBase.New(MessageType.EurexETIQuoteRequestResponse, MessageCategory.Order, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
        ExecID = Nothing
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim vstream As New MemoryStream
        Dim vwriter As New BinaryWriter(vstream, Encoding.UTF8)
        ' An unlisted version matches no Case and yields an empty byte array.
        Select Case Me.MessageVersion
            Case CType(1, Short)
                Me.WriteNRResponseHeaderME(vwriter)
                ETIWriteUTCTimestamp(vwriter, Me.ExecID)

            Case CType(2, Short), CType(25, Short), CType(30, Short), CType(40, Short), CType(50, Short), CType(60, Short), CType(61, Short), CType(70, Short), CType(71, Short), CType(80, Short), CType(81, Short), CType(90, Short), CType(91, Short), CType(100, Short), CType(101, Short), CType(110, Short), CType(111, Short), CType(120, Short), CType(121, Short), CType(130, Short), CType(131, Short), CType(140, Short)
                Me.WriteNRResponseHeaderME(vwriter)
                ETIWriteUTCTimestamp(vwriter, Me.ExecID)

        End Select

        Return vstream.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData As Byte())
        Dim vstream As New MemoryStream(pbData)
        Dim vreader As New BinaryReader(vstream, Encoding.UTF8)
        ' An unlisted version reads nothing, and ExecID keeps its current value.
        Select Case Me.MessageVersion
            Case CType(1, Short)
                Me.ReadNRResponseHeaderME(vreader)
                Me.ExecID = ETIReadUTCTimestamp(vreader)

            Case CType(2, Short), CType(25, Short), CType(30, Short), CType(40, Short), CType(50, Short), CType(60, Short), CType(61, Short), CType(70, Short), CType(71, Short), CType(80, Short), CType(81, Short), CType(90, Short), CType(91, Short), CType(100, Short), CType(101, Short), CType(110, Short), CType(111, Short), CType(120, Short), CType(121, Short), CType(130, Short), CType(131, Short), CType(140, Short)
                Me.ReadNRResponseHeaderME(vreader)
                Me.ExecID = ETIReadUTCTimestamp(vreader)

        End Select

    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim vDoc As New XmlDocument
        Dim vNode As XmlNode = vDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
        vDoc.AppendChild(vNode)
        TraceNRResponseHeaderME(vNode)
        XMLUtil.SaveAttribute(vNode, "ExecID", Me.ExecID)
        Return vNode.OuterXml
    End Function

    Public Overrides ReadOnly Property UsesMsgSeqNum() As Boolean
        Get
            Return True
        End Get
    End Property

End Class

#End Region
