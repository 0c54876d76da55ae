' Encodes, decodes and traces a request carrying a subscription scope, a partition, an application
' id and a range bounded by two 16-byte message identifiers. BuildMessageBytes and
' ParseMessageBytes each keep two cases with identical bodies: one for version 1 and one for the
' listed later versions. BuildMessageXML adds the same fields as attributes after the header
' trace.
Imports System.IO
Imports System.Text
Imports System.Xml

<System.CLSCompliant(False)> Public Class MsgEurexETIRetransmitOrderQuote
    Inherits MsgEurexETIBase

    Sub New()
        MyBase.New(MessageType.EurexETIRetransmitOrderQuote, MessageCategory.Order)
    End Sub

    Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.EurexETIRetransmitOrderQuote, MessageCategory.Order, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
        SubscriptionScope = Nothing
        RefApplID = Nothing
        ApplBegMsgID = Nothing
        ApplEndMsgID = Nothing
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMemoryStream As MemoryStream = New MemoryStream
        Dim oWriter As BinaryWriter = New BinaryWriter(oMemoryStream, Encoding.UTF8)

        ' The field order is scope, partition, application id, the two identifiers and one pad
        ' byte. An unlisted version writes nothing at all and returns an empty array.
        Select Case MessageVersion
            Case 1
                WriteRequestHeader(oWriter)
                ETIWriteUInt32(oWriter, SubscriptionScope)
                ETIWriteUInt16(oWriter, PartitionID)
                ETIWriteUInt8(oWriter, RefApplID)
                ' The 16 passed for each identifier must match the 16 used by ETIReadData in
                ' ParseMessageBytes.
                ETIWriteData(oWriter, ApplBegMsgID, 16)
                ETIWriteData(oWriter, ApplEndMsgID, 16)
                ETIWritePad(oWriter, 1)

            Case 2,25,30,40,50,60,61,70,71,80,81,90,91,100,101,110,111,120,121,130,131, 140
                WriteRequestHeader(oWriter)
                ETIWriteUInt32(oWriter, SubscriptionScope)
                ETIWriteUInt16(oWriter, PartitionID)
                ETIWriteUInt8(oWriter, RefApplID)
                ETIWriteData(oWriter, ApplBegMsgID, 16)
                ETIWriteData(oWriter, ApplEndMsgID, 16)
                ETIWritePad(oWriter, 1)

        End Select

        BuildMessageBytes = oMemoryStream.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim oMemoryStream As MemoryStream = New MemoryStream(pbData)
        Dim oReader As BinaryReader = New BinaryReader(oMemoryStream, Encoding.UTF8)

        ' An unlisted version reads nothing and leaves the fields unchanged; otherwise each read
        ' mirrors the write at the same position.
        Select Case MessageVersion
            Case 1
                ReadRequestHeader(oReader)
                SubscriptionScope = ETIReadUInt32(oReader)
                PartitionID = ETIReadUInt16(oReader)
                RefApplID = ETIReadUInt8(oReader)
                ' Each identifier is stored as the byte array returned by the read, with 16 bytes
                ' requested for each.
                ApplBegMsgID = ETIReadData(oReader, 16)
                ApplEndMsgID = ETIReadData(oReader, 16)
                ETIReadPad(oReader, 1)

            Case 2,25,30,40,50,60,61,70,71,80,81,90,91,100,101,110,111,120,121,130,131, 140
                ReadRequestHeader(oReader)
                SubscriptionScope = ETIReadUInt32(oReader)
                PartitionID = ETIReadUInt16(oReader)
                RefApplID = ETIReadUInt8(oReader)
                ApplBegMsgID = ETIReadData(oReader, 16)
                ApplEndMsgID = ETIReadData(oReader, 16)
                ETIReadPad(oReader, 1)

        End Select

    End Sub

    Protected Overrides Function BuildMessageXML() As String
        BuildMessageXML = ""
        Dim oXMLDoc As XmlDocument = New XmlDocument
        Dim oXMLElem As XmlNode
        oXMLElem = oXMLDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        oXMLDoc.AppendChild(oXMLElem)
        TraceRequestHeader(oXMLElem)
        XMLUtil.SaveAttribute(oXMLElem, "SubscriptionScope", SubscriptionScope)
        XMLUtil.SaveAttribute(oXMLElem, "PartitionID", PartitionID)
        XMLUtil.SaveAttribute(oXMLElem, "RefApplID", RefApplID)
        ' The identifier byte arrays go to XMLUtil.SaveAttribute as they are, so their text form
        ' depends on that helper.
        XMLUtil.SaveAttribute(oXMLElem, "ApplBegMsgID", ApplBegMsgID)
        XMLUtil.SaveAttribute(oXMLElem, "ApplEndMsgID", ApplEndMsgID)
        BuildMessageXML = oXMLElem.OuterXml
    End Function

    ''' <summary>
    ''' Returns True for every instance of this message.
    ''' </summary>
    Public Overrides ReadOnly Property UsesMsgSeqNum As Boolean
        Get
            UsesMsgSeqNum = True
        End Get
    End Property


End Class
