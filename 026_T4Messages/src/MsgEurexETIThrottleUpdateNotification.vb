' Converts a throttle-update notification to and from its binary form and renders it as XML. The
' notification carries three nullable fields after the shared notification header: a signed 64-bit
' time interval and two unsigned 32-bit counts. BuildMessageBytes and ParseMessageBytes use the
' same field order for each recognized version. This keeps bytes written by one readable by the
' other. Both constructors pass the fixed message type and Misc category to the base class.
Option Strict Off

Imports System.IO

<CLSCompliant(False)>
Public Class MsgEurexETIThrottleUpdateNotification
    Inherits MsgEurexETIBase


    Public Sub New()
        MyBase.New(MessageType.EurexETIThrottleUpdateNotification, MessageCategory.Misc)
    End Sub

    ''' <summary>
    ''' The version chosen here selects the byte layout used later by the build and parse methods.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.EurexETIThrottleUpdateNotification, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
        ' Clearing to Nothing happens after the base reset, so the header and these fields start
        ' empty together.
        ThrottleTimeInterval = Nothing
        ThrottleNoMsgs = Nothing
        ThrottleDisconnectLimit = Nothing
    End Sub


    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim addData As MemoryStream = New MemoryStream()
        Dim BinaryWriterObj As BinaryWriter = New BinaryWriter(addData, System.Text.Encoding.UTF8)

        ' Version 1 and every listed later version share one layout: the header, an 8-byte
        ' interval, then two 4-byte counts, which is 16 bytes after the header. Any other version
        ' writes nothing, so the result is an empty array.
        Select Case MessageVersion
            Case 1
                WriteNotifHeader(BinaryWriterObj)
                ETIWriteInt64(BinaryWriterObj, ThrottleTimeInterval)
                ETIWriteUInt32(BinaryWriterObj, ThrottleNoMsgs)
                ETIWriteUInt32(BinaryWriterObj, ThrottleDisconnectLimit)


            Case 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 131, 140
                WriteNotifHeader(BinaryWriterObj)
                ETIWriteInt64(BinaryWriterObj, ThrottleTimeInterval)
                ETIWriteUInt32(BinaryWriterObj, ThrottleNoMsgs)
                ETIWriteUInt32(BinaryWriterObj, ThrottleDisconnectLimit)
            Case Else
                ' no other older version
        End Select
        Return addData.ToArray       ' Returns the data in an array
    End Function

    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        Dim dataMemStream As MemoryStream = New MemoryStream(pbData)
        Dim binaryReader As BinaryReader = New BinaryReader(dataMemStream, System.Text.Encoding.UTF8)

        ' Reads must follow the write order exactly. For an unlisted version nothing is read and
        ' the fields keep their current values.
        Select Case MessageVersion
            Case 1
                ReadNotifHeader(binaryReader)
                ThrottleTimeInterval = ETIReadInt64(binaryReader)
                ThrottleNoMsgs = ETIReadUInt32(binaryReader)
                ThrottleDisconnectLimit = ETIReadUInt32(binaryReader)


            Case 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 131, 140
                ReadNotifHeader(binaryReader)
                ThrottleTimeInterval = ETIReadInt64(binaryReader)
                ThrottleNoMsgs = ETIReadUInt32(binaryReader)
                ThrottleDisconnectLimit = ETIReadUInt32(binaryReader)
            Case Else
                'No other older version defined
        End Select
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim doc As System.Xml.XmlDocument
        doc = New System.Xml.XmlDocument()
        ' The root element takes the name of the message type enum value.
        Dim node As System.Xml.XmlNode = doc.CreateNode(System.Xml.XmlNodeType.Element, Me.MessageType.ToString(), "")
        doc.AppendChild(node)

        TraceNotifHeader(node)
        XMLUtil.SaveAttribute(node, "ThrottleTimeInterval", ThrottleTimeInterval)
        XMLUtil.SaveAttribute(node, "ThrottleNoMsgs", ThrottleNoMsgs)
        XMLUtil.SaveAttribute(node, "ThrottleDisconnectLimit", ThrottleDisconnectLimit)

        Return node.OuterXml
    End Function


#Region "Public Fields"
    ''' <summary>
    ''' Nullable types let an unset field be told apart from a zero value.
    ''' </summary>
    Public ThrottleTimeInterval As Long?
    Public ThrottleNoMsgs As UInteger?
    Public ThrottleDisconnectLimit As UInteger?
#End Region


End Class
