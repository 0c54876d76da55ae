' Encodes, decodes and traces a request that carries a begin and end application sequence number,
' a partition and an application id. The field layout depends on MessageVersion: versions 1, 2,
' 25, 30 and 40 send SubscriptionScope, while the listed versions from 50 to 140 omit it and pad
' with five bytes instead of one. ParseMessageBytes mirrors BuildMessageBytes case by case, and
' BuildMessageXML traces all fields whatever the version.
Imports System.IO
Imports System.Text
Imports System.Xml

<System.CLSCompliant(False)> Public Class MsgEurexETIRetransmit
    Inherits MsgEurexETIBase

    Sub New()
        MyBase.New(MessageType.EurexETIRetransmit, MessageCategory.Misc)
    End Sub

    Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.EurexETIRetransmit, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
        ApplBegSeqNum = Nothing
        ApplEndSeqNum = Nothing
        SubscriptionScope = Nothing
        RefApplID = Nothing
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMemoryStream As MemoryStream = New MemoryStream
        Dim oWriter As BinaryWriter = New BinaryWriter(oMemoryStream, Encoding.UTF8)

        ' The first two cases are byte for byte identical, so keep them in step when editing. A
        ' version outside every case matches nothing, so not even the header is written and an
        ' empty array is returned.
        Select Case MessageVersion
            Case 1
                WriteRequestHeader(oWriter)
                ETIWriteSeqNum(oWriter, ApplBegSeqNum)
                ETIWriteSeqNum(oWriter, ApplEndSeqNum)
                ETIWriteUInt32(oWriter, SubscriptionScope)
                ETIWriteUInt16(oWriter, PartitionID)
                ETIWriteUInt8(oWriter, RefApplID)
                ETIWritePad(oWriter, 1)

            Case 2,25,30,40
                WriteRequestHeader(oWriter)
                ETIWriteSeqNum(oWriter, ApplBegSeqNum)
                ETIWriteSeqNum(oWriter, ApplEndSeqNum)
                ETIWriteUInt32(oWriter, SubscriptionScope)
                ETIWriteUInt16(oWriter, PartitionID)
                ETIWriteUInt8(oWriter, RefApplID)
                ETIWritePad(oWriter, 1)

            ' From version 50 the four-byte SubscriptionScope is dropped and the trailing pad
            ' grows from 1 to 5. After the two sequence numbers, both layouts therefore take 8
            ' bytes: 4+2+1+1 against 2+1+5.
            Case 50,60,61,70,71,80,81,90,91,100,101,110,111,120,121,130,131, 140
                WriteRequestHeader(oWriter)
                ETIWriteSeqNum(oWriter, ApplBegSeqNum)
                ETIWriteSeqNum(oWriter, ApplEndSeqNum)
                ETIWriteUInt16(oWriter, PartitionID)
                ETIWriteUInt8(oWriter, RefApplID)
                ETIWritePad(oWriter, 5)

        End Select

        BuildMessageBytes = oMemoryStream.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim oMemoryStream As MemoryStream = New MemoryStream(pbData)
        Dim oReader As BinaryReader = New BinaryReader(oMemoryStream, Encoding.UTF8)

        ' Must stay case for case in step with BuildMessageBytes; an unlisted version reads
        ' nothing and leaves every field as it was.
        Select Case MessageVersion
            Case 1
                ReadRequestHeader(oReader)
                ApplBegSeqNum = ETIReadSeqNum(oReader)
                ApplEndSeqNum = ETIReadSeqNum(oReader)
                SubscriptionScope = ETIReadUInt32(oReader)
                PartitionID = ETIReadUInt16(oReader)
                RefApplID = ETIReadUInt8(oReader)
                ETIReadPad(oReader, 1)

            Case 2,25,30,40
                ReadRequestHeader(oReader)
                ApplBegSeqNum = ETIReadSeqNum(oReader)
                ApplEndSeqNum = ETIReadSeqNum(oReader)
                SubscriptionScope = ETIReadUInt32(oReader)
                PartitionID = ETIReadUInt16(oReader)
                RefApplID = ETIReadUInt8(oReader)
                ETIReadPad(oReader, 1)

            ' In these versions SubscriptionScope is not read, so it keeps whatever value it had
            ' before parsing.
            Case 50,60,61,70,71,80,81,90,91,100,101,110,111,120,121,130,131, 140
                ReadRequestHeader(oReader)
                ApplBegSeqNum = ETIReadSeqNum(oReader)
                ApplEndSeqNum = ETIReadSeqNum(oReader)
                PartitionID = ETIReadUInt16(oReader)
                RefApplID = ETIReadUInt8(oReader)
                ETIReadPad(oReader, 5)

        End Select

    End Sub

    ''' <summary>
    ''' Emits SubscriptionScope even for versions that do not send it, so the trace can show a value
    ''' that was never on the wire.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        BuildMessageXML = ""
        Dim oXMLDoc As XmlDocument = New XmlDocument
        Dim oXMLElem As XmlNode
        oXMLElem = oXMLDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        oXMLDoc.AppendChild(oXMLElem)
        TraceRequestHeader(oXMLElem)
        XMLUtil.SaveAttribute(oXMLElem, "ApplBegSeqNum", ApplBegSeqNum)
        XMLUtil.SaveAttribute(oXMLElem, "ApplEndSeqNum", ApplEndSeqNum)
        XMLUtil.SaveAttribute(oXMLElem, "SubscriptionScope", SubscriptionScope)
        XMLUtil.SaveAttribute(oXMLElem, "PartitionID", PartitionID)
        XMLUtil.SaveAttribute(oXMLElem, "RefApplID", RefApplID)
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
