' Converts each Eurex ETI session and user-administration message between its public fields, a
' fixed binary layout and a one-element XML trace. A class is built either empty, with its fields
' cleared by InitMessageData, or from a message version and received bytes handed to the base
' class. BuildMessageBytes and ParseMessageBytes both switch on MessageVersion and must write and
' read the same header, fields, widths and padding in the same order, or every later field is
' misaligned. A version missing from a Select Case matches no branch, so no bytes are written and
' parsing assigns nothing. Only the user logout notification changes its layout between versions;
' every other class repeats one layout in two identical cases.
Imports System.IO
Imports System.Text
Imports System.Xml
Imports T4

<CLSCompliant(False)>
Partial Public Class MsgEurexETITradeNotificationStatus
    Inherits MsgEurexETIBase

    ''' <summary>
    ''' Nullable so that Nothing can mark the field as not set, which InitMessageData relies on.
    ''' </summary>
    Public TradSesEvent As Byte?

    ''' <summary>
    ''' Creates an empty outgoing message of this type in the Order category.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.EurexETITradeNotificationStatus, MessageCategory.[Order])
    End Sub

    ''' <summary>
    ''' Hands the message version and raw received bytes to the base constructor, under the same
    ''' type and category as the empty constructor.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.EurexETITradeNotificationStatus, MessageCategory.[Order], piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Runs the base reset first and then clears this class's own field, so a reused instance
    ''' carries no stale value.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
        TradSesEvent = Nothing
    End Sub

    ''' <summary>
    ''' Writes the header first and then the body. The body byte count must match what
    ''' ParseMessageBytes consumes for the same version.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim muStream As MemoryStream = New MemoryStream
        Dim mbwWriter As BinaryWriter = New BinaryWriter(muStream, Encoding.UTF8)

        ' Version 1 and the later listed versions write the same bytes; any other version writes
        ' nothing and returns an empty array.
        Select Case MessageVersion
            Case 1
                WriteRBCHeader(mbwWriter)

                ETIWriteUInt8(mbwWriter, TradSesEvent)
                ' Seven pad bytes follow the one-byte event field, keeping the body to eight
                ' bytes.
                ETIWritePad(mbwWriter, 7)

            Case 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 131, 140
                WriteRBCHeader(mbwWriter)

                ETIWriteUInt8(mbwWriter, TradSesEvent)
                ETIWritePad(mbwWriter, 7)

        End Select

        ' ToArray copies only the bytes written, so the result has no trailing buffer slack.
        Return muStream.ToArray
    End Function

    ''' <summary>
    ''' Reads in the same order as BuildMessageBytes wrote, so each field is taken from the right
    ''' offset. The pad read consumes the seven filler bytes.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim muStream As MemoryStream = New MemoryStream(pbData)
        Dim mbrReader As BinaryReader = New BinaryReader(muStream, Encoding.UTF8)
        Select Case MessageVersion
            Case 1
                ReadRBCHeader(mbrReader)

                TradSesEvent = ETIReadUInt8(mbrReader)
                ETIReadPad(mbrReader, 7)

            Case 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 131, 140
                ReadRBCHeader(mbrReader)

                TradSesEvent = ETIReadUInt8(mbrReader)
                ETIReadPad(mbrReader, 7)

        End Select
    End Sub

    ''' <summary>
    ''' Builds a standalone element named after the message type. The header attributes go on first
    ''' and the field attributes after them, and only the element's markup is returned.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim doc As XmlDocument = New XmlDocument()
        Dim node As XmlNode = doc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        doc.AppendChild(node)
        TraceRBCHeader(node)
        XMLUtil.SaveAttribute(node, "TradSesEvent", TradSesEvent)

        Return node.OuterXml
    End Function

End Class


<CLSCompliant(False)>
Partial Public Class MsgEurexETITradingSessionEvent
    Inherits MsgEurexETIBase

    ''' <summary>
    ''' Written first in the body, straight after the header, as a signed 32-bit value.
    ''' </summary>
    Public MarketSegmentID As Int32?

    ''' <summary>
    ''' Stored as an unsigned integer and passed through the local-market-date helpers rather than a
    ''' plain integer write.
    ''' </summary>
    Public TradeDate As UInteger?

    Public TradSesEvent As Byte?

    ''' <summary>
    ''' Raw bytes, written and read with a fixed length of 16; InitMessageData sets it to Nothing.
    ''' </summary>
    Public RefApplLastMsgID() As Byte


    Public Sub New()
        MyBase.New(MessageType.EurexETITradingSessionEvent, MessageCategory.[Order])
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.EurexETITradingSessionEvent, MessageCategory.[Order], piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Clears all four body fields after the base reset, so an unset field stays Nothing until it
    ''' is assigned or parsed.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
        MarketSegmentID = Nothing
        TradeDate = Nothing
        TradSesEvent = Nothing
        RefApplLastMsgID = Nothing
    End Sub

    ''' <summary>
    ''' The body order is segment, trade date, event, the 16-byte reference and seven pad bytes.
    ''' ParseMessageBytes depends on exactly this order.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim muStream As MemoryStream = New MemoryStream
        Dim mbwWriter As BinaryWriter = New BinaryWriter(muStream, Encoding.UTF8)

        Select Case MessageVersion
            Case 1
                WriteRBCHeaderME(mbwWriter)

                ETIWriteInt32(mbwWriter, MarketSegmentID)
                ETIWriteLocalMktDate(mbwWriter, TradeDate)
                ETIWriteUInt8(mbwWriter, TradSesEvent)
                ' The 16 is the fixed field length that ETIReadData uses again on parse; changing
                ' one without the other shifts the trailing pad.
                ETIWriteData(mbwWriter, RefApplLastMsgID, 16)
                ETIWritePad(mbwWriter, 7)

            Case 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 131, 140
                WriteRBCHeaderME(mbwWriter)

                ETIWriteInt32(mbwWriter, MarketSegmentID)
                ETIWriteLocalMktDate(mbwWriter, TradeDate)
                ETIWriteUInt8(mbwWriter, TradSesEvent)
                ETIWriteData(mbwWriter, RefApplLastMsgID, 16)
                ETIWritePad(mbwWriter, 7)

        End Select

        Return muStream.ToArray
    End Function

    ''' <summary>
    ''' Reads the matching header variant and then the fields in write order. RefApplLastMsgID gets
    ''' whatever 16-byte array ETIReadData returns.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim muStream As MemoryStream = New MemoryStream(pbData)
        Dim mbrReader As BinaryReader = New BinaryReader(muStream, Encoding.UTF8)
        Select Case MessageVersion
            Case 1
                ReadRBCHeaderME(mbrReader)

                MarketSegmentID = ETIReadInt32(mbrReader)
                TradeDate = ETIReadLocalMktDate(mbrReader)
                TradSesEvent = ETIReadUInt8(mbrReader)
                RefApplLastMsgID = ETIReadData(mbrReader, 16)
                ETIReadPad(mbrReader, 7)

            Case 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 131, 140
                ReadRBCHeaderME(mbrReader)

                MarketSegmentID = ETIReadInt32(mbrReader)
                TradeDate = ETIReadLocalMktDate(mbrReader)
                TradSesEvent = ETIReadUInt8(mbrReader)
                RefApplLastMsgID = ETIReadData(mbrReader, 16)
                ETIReadPad(mbrReader, 7)

        End Select
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim doc As XmlDocument = New XmlDocument()
        Dim node As XmlNode = doc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        doc.AppendChild(node)
        TraceRBCHeaderME(node)
        XMLUtil.SaveAttribute(node, "MarketSegmentID", MarketSegmentID)
        XMLUtil.SaveAttribute(node, "TradeDate", TradeDate)
        XMLUtil.SaveAttribute(node, "TradSesEvent", TradSesEvent)
        ' The byte array goes to SaveAttribute as it is; the conversion to text is left to
        ' XMLUtil.
        XMLUtil.SaveAttribute(node, "RefApplLastMsgID", RefApplLastMsgID)

        Return node.OuterXml
    End Function

End Class


<CLSCompliant(False)>
Partial Public Class MsgEurexETIUnsubscribe
    Inherits MsgEurexETIBase

    ''' <summary>
    ''' The only body field, written as an unsigned 32-bit value and followed by four pad bytes.
    ''' </summary>
    Public RefApplSubID As UInteger?


    Public Sub New()
        MyBase.New(MessageType.EurexETIUnsubscribe, MessageCategory.[Misc])
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.EurexETIUnsubscribe, MessageCategory.[Misc], piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()

        RefApplSubID = Nothing

    End Sub

    ''' <summary>
    ''' Writes the request header, then the subscription id, then four pad bytes. Unlisted versions
    ''' return an empty array.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim muStream As MemoryStream = New MemoryStream
        Dim mbwWriter As BinaryWriter = New BinaryWriter(muStream, Encoding.UTF8)

        Select Case MessageVersion
            Case 1
                WriteRequestHeader(mbwWriter)
                ETIWriteUInt32(mbwWriter, RefApplSubID)
                ETIWritePad(mbwWriter, 4)

            Case 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 131, 140
                WriteRequestHeader(mbwWriter)
                ETIWriteUInt32(mbwWriter, RefApplSubID)
                ETIWritePad(mbwWriter, 4)

        End Select

        Return muStream.ToArray
    End Function

    ''' <summary>
    ''' Mirrors BuildMessageBytes: request header, the id, and then the four pad bytes are skipped.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim muStream As MemoryStream = New MemoryStream(pbData)
        Dim mbrReader As BinaryReader = New BinaryReader(muStream, Encoding.UTF8)
        Select Case MessageVersion
            Case 1
                ReadRequestHeader(mbrReader)
                RefApplSubID = ETIReadUInt32(mbrReader)
                ETIReadPad(mbrReader, 4)

            Case 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 131, 140
                ReadRequestHeader(mbrReader)
                RefApplSubID = ETIReadUInt32(mbrReader)
                ETIReadPad(mbrReader, 4)

        End Select
    End Sub

    ''' <summary>
    ''' The trace uses the request-header variant to match the header that was written.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim doc As XmlDocument = New XmlDocument()
        Dim node As XmlNode = doc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        doc.AppendChild(node)
        TraceRequestHeader(node)
        XMLUtil.SaveAttribute(node, "RefApplSubID", RefApplSubID)

        Return node.OuterXml
    End Function

    ''' <summary>
    ''' Fixed at True for this message whatever the version.
    ''' </summary>
    Public Overrides ReadOnly Property UsesMsgSeqNum As Boolean
        Get
            Return True
        End Get
    End Property

End Class


<CLSCompliant(False)>
Partial Public Class MsgEurexETIUnsubscribeResponse
    Inherits MsgEurexETIBase


    ''' <summary>
    ''' Creates an empty response; the message has no body fields, only the response header.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.EurexETIUnsubscribeResponse, MessageCategory.[Misc])
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.EurexETIUnsubscribeResponse, MessageCategory.[Misc], piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
    End Sub

    ''' <summary>
    ''' The whole message is the response header, so both version branches write only that.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim muStream As MemoryStream = New MemoryStream
        Dim mbwWriter As BinaryWriter = New BinaryWriter(muStream, Encoding.UTF8)

        Select Case MessageVersion
            Case 1
                WriteResponseHeader(mbwWriter)

            Case 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 131, 140
                WriteResponseHeader(mbwWriter)

        End Select

        Return muStream.ToArray
    End Function

    ''' <summary>
    ''' Only the response header is read. Bytes beyond it in pbData are left unread.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim muStream As MemoryStream = New MemoryStream(pbData)
        Dim mbrReader As BinaryReader = New BinaryReader(muStream, Encoding.UTF8)
        Select Case MessageVersion
            Case 1
                ReadResponseHeader(mbrReader)

            Case 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 131, 140
                ReadResponseHeader(mbrReader)

        End Select
    End Sub

    ''' <summary>
    ''' The trace holds only the response-header attributes.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim doc As XmlDocument = New XmlDocument()
        Dim node As XmlNode = doc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        doc.AppendChild(node)
        TraceResponseHeader(node)

        Return node.OuterXml
    End Function

    ''' <summary>
    ''' Fixed at True for this message whatever the version.
    ''' </summary>
    Public Overrides ReadOnly Property UsesMsgSeqNum As Boolean
        Get
            Return True
        End Get
    End Property

End Class


<CLSCompliant(False)>
Partial Public Class MsgEurexETIUserLogon
    Inherits MsgEurexETIBase

    ''' <summary>
    ''' Written as an unsigned 32-bit number, not as text.
    ''' </summary>
    Public Username As UInteger?
    ''' <summary>
    ''' Kept as a string here; on the wire it uses the terminable-string helpers with a fixed width
    ''' of 32.
    ''' </summary>
    Public Password As String

    Public Sub New()
        MyBase.New(MessageType.EurexETIUserLogon, MessageCategory.[Misc])
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.EurexETIUserLogon, MessageCategory.[Misc], piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()

        Username = Nothing
        Password = Nothing
    End Sub

    ''' <summary>
    ''' The layout is request header, Username, Password at a fixed 32-character width, and then
    ''' four pad bytes.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim muStream As MemoryStream = New MemoryStream
        Dim mbwWriter As BinaryWriter = New BinaryWriter(muStream, Encoding.UTF8)

        Select Case MessageVersion
            Case 1
                WriteRequestHeader(mbwWriter)

                ETIWriteUInt32(mbwWriter, Username)
                ' The 32 must equal the width ParseMessageBytes passes to ETIReadTerminableString,
                ' or the pad and everything after it shift.
                ETIWriteTerminableString(mbwWriter, Password, 32)
                ETIWritePad(mbwWriter, 4)

            Case 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 131, 140
                WriteRequestHeader(mbwWriter)

                ETIWriteUInt32(mbwWriter, Username)
                ETIWriteTerminableString(mbwWriter, Password, 32)
                ETIWritePad(mbwWriter, 4)

        End Select

        Return muStream.ToArray
    End Function

    ''' <summary>
    ''' Reads the fields in write order. Password gets whatever ETIReadTerminableString returns for
    ''' the 32-character field.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim muStream As MemoryStream = New MemoryStream(pbData)
        Dim mbrReader As BinaryReader = New BinaryReader(muStream, Encoding.UTF8)
        Select Case MessageVersion
            Case 1
                ReadRequestHeader(mbrReader)

                Username = ETIReadUInt32(mbrReader)
                Password = ETIReadTerminableString(mbrReader, 32)
                ETIReadPad(mbrReader, 4)

            Case 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 131, 140
                ReadRequestHeader(mbrReader)

                Username = ETIReadUInt32(mbrReader)
                Password = ETIReadTerminableString(mbrReader, 32)
                ETIReadPad(mbrReader, 4)

        End Select
    End Sub

    ''' <summary>
    ''' The trace never carries the password text.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim doc As XmlDocument = New XmlDocument()
        Dim node As XmlNode = doc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        doc.AppendChild(node)
        TraceRequestHeader(node)
        XMLUtil.SaveAttribute(node, "Username", Username)
        ' A set password becomes a row of asterisks and an unset one stays Nothing, so the trace
        ' still shows whether a password was present.
        XMLUtil.SaveAttribute(node, "Password", If(Password Is Nothing, Nothing, "********"))

        Return node.OuterXml
    End Function

    ''' <summary>
    ''' Fixed at True for this message whatever the version.
    ''' </summary>
    Public Overrides ReadOnly Property UsesMsgSeqNum As Boolean
        Get
            Return True
        End Get
    End Property

End Class


<CLSCompliant(False)>
Partial Public Class MsgEurexETIUserLogonResponse
    Inherits MsgEurexETIBase


    ''' <summary>
    ''' Creates an empty response made up of only the response header.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.EurexETIUserLogonResponse, MessageCategory.[Misc])
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.EurexETIUserLogonResponse, MessageCategory.[Misc], piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
    End Sub

    ''' <summary>
    ''' Both branches write only the response header; unlisted versions yield an empty array.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim muStream As MemoryStream = New MemoryStream
        Dim mbwWriter As BinaryWriter = New BinaryWriter(muStream, Encoding.UTF8)

        Select Case MessageVersion
            Case 1
                WriteResponseHeader(mbwWriter)

            Case 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 131, 140
                WriteResponseHeader(mbwWriter)

        End Select

        Return muStream.ToArray
    End Function

    ''' <summary>
    ''' Consumes only the response header; there are no body fields to fill.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim muStream As MemoryStream = New MemoryStream(pbData)
        Dim mbrReader As BinaryReader = New BinaryReader(muStream, Encoding.UTF8)
        Select Case MessageVersion
            Case 1
                ReadResponseHeader(mbrReader)

            Case 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 131, 140
                ReadResponseHeader(mbrReader)

        End Select
    End Sub

    ''' <summary>
    ''' The trace carries just the response-header attributes.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim doc As XmlDocument = New XmlDocument()
        Dim node As XmlNode = doc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        doc.AppendChild(node)
        TraceResponseHeader(node)

        Return node.OuterXml
    End Function

    Public Overrides ReadOnly Property UsesMsgSeqNum As Boolean
        Get
            Return True
        End Get
    End Property

End Class


<CLSCompliant(False)>
Partial Public Class MsgEurexETIUserLogout
    Inherits MsgEurexETIBase

    ''' <summary>
    ''' The only body field, an unsigned 32-bit value followed by four pad bytes.
    ''' </summary>
    Public Username As UInteger?

    Public Sub New()
        MyBase.New(MessageType.EurexETIUserLogout, MessageCategory.[Misc])
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.EurexETIUserLogout, MessageCategory.[Misc], piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()

        Username = Nothing
    End Sub

    ''' <summary>
    ''' The layout is request header, Username and then four pad bytes, the same in both version
    ''' branches.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim muStream As MemoryStream = New MemoryStream
        Dim mbwWriter As BinaryWriter = New BinaryWriter(muStream, Encoding.UTF8)

        Select Case MessageVersion
            Case 1
                WriteRequestHeader(mbwWriter)

                ETIWriteUInt32(mbwWriter, Username)
                ETIWritePad(mbwWriter, 4)

            Case 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 131, 140
                WriteRequestHeader(mbwWriter)

                ETIWriteUInt32(mbwWriter, Username)
                ETIWritePad(mbwWriter, 4)

        End Select

        Return muStream.ToArray
    End Function

    ''' <summary>
    ''' Reads the request header and Username, then skips the same four pad bytes.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim muStream As MemoryStream = New MemoryStream(pbData)
        Dim mbrReader As BinaryReader = New BinaryReader(muStream, Encoding.UTF8)
        Select Case MessageVersion
            Case 1
                ReadRequestHeader(mbrReader)

                Username = ETIReadUInt32(mbrReader)
                ETIReadPad(mbrReader, 4)

            Case 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 131, 140
                ReadRequestHeader(mbrReader)

                Username = ETIReadUInt32(mbrReader)
                ETIReadPad(mbrReader, 4)

        End Select
    End Sub

    ''' <summary>
    ''' The trace pairs the request-header attributes with Username.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim doc As XmlDocument = New XmlDocument()
        Dim node As XmlNode = doc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        doc.AppendChild(node)
        TraceRequestHeader(node)
        XMLUtil.SaveAttribute(node, "Username", Username)

        Return node.OuterXml
    End Function

    Public Overrides ReadOnly Property UsesMsgSeqNum As Boolean
        Get
            Return True
        End Get
    End Property

End Class


<CLSCompliant(False)>
Partial Public Class MsgEurexETIUserLogoutNotification
    Inherits MsgEurexETIBase

    ''' <summary>
    ''' Its position in the body depends on the version.
    ''' </summary>
    Public Username As UInteger?
    Public UserStatus As Byte?
    ''' <summary>
    ''' Variable-length text whose byte count is carried in a 16-bit counter ahead of it.
    ''' </summary>
    Public VarText As String


    Public Sub New()
        MyBase.New(MessageType.EurexETIUserLogoutNotification, MessageCategory.[Misc])
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.EurexETIUserLogoutNotification, MessageCategory.[Misc], piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()

        Username = Nothing
        UserStatus = Nothing
        VarText = Nothing
    End Sub

    ''' <summary>
    ''' Two layouts exist, one for versions 40 to 81 and one for 90 onward. Versions 1, 2, 25 and 30
    ''' match no case and produce an empty array.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim muStream As MemoryStream = New MemoryStream
        Dim mbwWriter As BinaryWriter = New BinaryWriter(muStream, Encoding.UTF8)

        Select Case MessageVersion
            ' Older layout: status byte, three pad bytes, Username, the text counter and six pad
            ' bytes, then the text.
            Case 40, 50, 60, 61, 70, 71, 80, 81
                WriteNotifHeader(mbwWriter)

                ETIWriteUInt8(mbwWriter, UserStatus)
                ETIWritePad(mbwWriter, 3)
                ETIWriteUInt32(mbwWriter, Username)
                ' The text length is the string length rounded up to a multiple of 8, capped at
                ' 2000. For 13 characters, 13 + 3 = 16. For 1995, 1995 + 5 = 2000. For 2001,
                ' 2001 + 7 = 2008, which is capped to 2000. The same count goes in the counter
                ' and bounds the string write.
                Dim uVarTextLength As UInt16 = 0
                If Not VarText Is Nothing Then
                    uVarTextLength = CType(VarText.Length, UInt16)
                    ' A length already a multiple of 8 is left as it is: for 16, 16 Mod 8 = 0, 8 -
                    ' 0 = 8 and 8 Mod 8 = 0. The outer Mod stops 8 being added in that case.
                    uVarTextLength += CType((8 - uVarTextLength Mod 8) Mod 8, UInt16)
                    uVarTextLength = Math.Min(uVarTextLength, CType(2000, UInt16))
                End If
                ETIWriteCounter16(mbwWriter, uVarTextLength)
                ETIWritePad(mbwWriter, 6)
                ETIWriteString(mbwWriter, VarText, uVarTextLength)

            ' Newer layout: Username, then the counter, then the status byte and one pad byte,
            ' then the text. The fixed fields are reordered and the padding shrinks from nine
            ' bytes to one.
            Case 90, 91, 100, 101, 110, 111, 120, 121, 130, 131, 140
                WriteNotifHeader(mbwWriter)

                ' Same rounding and 2000 cap as the older branch. Under VB's default overflow
                ' checking, text longer than 65535 characters fails the UInt16 conversion, and
                ' lengths close to that limit can overflow when rounded up.
                Dim uVarTextLength As UInt16 = 0
                If Not VarText Is Nothing Then
                    uVarTextLength = CType(VarText.Length, UInt16)
                    uVarTextLength += CType((8 - uVarTextLength Mod 8) Mod 8, UInt16)
                    uVarTextLength = Math.Min(uVarTextLength, CType(2000, UInt16))
                End If
                ETIWriteUInt32(mbwWriter, Username)
                ETIWriteCounter16(mbwWriter, uVarTextLength)
                ETIWriteUInt8(mbwWriter, UserStatus)
                ETIWritePad(mbwWriter, 1)
                ' The text is written using the same count stored in the counter, so the reader
                ' can take exactly that many characters.
                ETIWriteString(mbwWriter, VarText, uVarTextLength)

        End Select

        Return muStream.ToArray
    End Function

    ''' <summary>
    ''' Each branch has to mirror its write branch, because the counter and the status byte sit at
    ''' different offsets in the two layouts.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim muStream As MemoryStream = New MemoryStream(pbData)
        Dim mbrReader As BinaryReader = New BinaryReader(muStream, Encoding.UTF8)
        Select Case MessageVersion
            Case 40, 50, 60, 61, 70, 71, 80, 81
                ReadNotifHeader(mbrReader)

                UserStatus = ETIReadUInt8(mbrReader)
                ETIReadPad(mbrReader, 3)
                Username = ETIReadUInt32(mbrReader)
                ' The counter is nullable; if it comes back as Nothing, the comparison below
                ' yields Nothing, the If treats that as False, and VarText becomes Nothing.
                Dim uVarTextLength As UInt16? = ETIReadCounter16(mbrReader)
                ETIReadPad(mbrReader, 6)
                ' A zero count also gives Nothing instead of an empty string, so an unset text
                ' survives a write and read round trip as Nothing.
                If uVarTextLength > 0 Then
                    VarText = ETIReadString(mbrReader, Convert.ToInt32(uVarTextLength))
                Else
                    VarText = Nothing
                End If

            Case 90, 91, 100, 101, 110, 111, 120, 121, 130, 131, 140
                ReadNotifHeader(mbrReader)

                Username = ETIReadUInt32(mbrReader)
                ' In this layout the counter comes before the status byte, yet the text is still
                ' read only after the single pad byte.
                Dim uVarTextLength As UInt16? = ETIReadCounter16(mbrReader)
                UserStatus = ETIReadUInt8(mbrReader)
                ETIReadPad(mbrReader, 1)
                ' Uses the same zero-or-Nothing rule as the older branch; the counter value sets
                ' how many characters are read.
                If uVarTextLength > 0 Then
                    VarText = ETIReadString(mbrReader, Convert.ToInt32(uVarTextLength))
                Else
                    VarText = Nothing
                End If

        End Select
    End Sub

    ''' <summary>
    ''' The trace uses the notification-header variant and records the text exactly as parsed,
    ''' padding included.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim doc As XmlDocument = New XmlDocument()
        Dim node As XmlNode = doc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        doc.AppendChild(node)
        TraceNotifHeader(node)
        XMLUtil.SaveAttribute(node, "Username", Username)
        XMLUtil.SaveAttribute(node, "UserStatus", UserStatus)
        XMLUtil.SaveAttribute(node, "VarText", VarText)

        Return node.OuterXml
    End Function

    ''' <summary>
    ''' Fixed at True for this message whatever the version.
    ''' </summary>
    Public Overrides ReadOnly Property UsesMsgSeqNum As Boolean
        Get
            Return True
        End Get
    End Property

End Class


<CLSCompliant(False)>
Partial Public Class MsgEurexETIUserLogoutResponse
    Inherits MsgEurexETIBase


    ''' <summary>
    ''' Creates an empty response; the message holds only the response header.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.EurexETIUserLogoutResponse, MessageCategory.[Misc])
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.EurexETIUserLogoutResponse, MessageCategory.[Misc], piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
    End Sub

    ''' <summary>
    ''' Both branches write only the response header, and versions outside the list yield an empty
    ''' array.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim muStream As MemoryStream = New MemoryStream
        Dim mbwWriter As BinaryWriter = New BinaryWriter(muStream, Encoding.UTF8)

        Select Case MessageVersion
            Case 1
                WriteResponseHeader(mbwWriter)

            Case 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 131, 140
                WriteResponseHeader(mbwWriter)

        End Select

        Return muStream.ToArray
    End Function

    ''' <summary>
    ''' Reads only the response header; the message has no body.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim muStream As MemoryStream = New MemoryStream(pbData)
        Dim mbrReader As BinaryReader = New BinaryReader(muStream, Encoding.UTF8)
        Select Case MessageVersion
            Case 1
                ReadResponseHeader(mbrReader)

            Case 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 131, 140
                ReadResponseHeader(mbrReader)

        End Select
    End Sub

    ''' <summary>
    ''' The trace contains only the response-header attributes.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim doc As XmlDocument = New XmlDocument()
        Dim node As XmlNode = doc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        doc.AppendChild(node)
        TraceResponseHeader(node)

        Return node.OuterXml
    End Function

    ''' <summary>
    ''' Fixed at True for this message whatever the version.
    ''' </summary>
    Public Overrides ReadOnly Property UsesMsgSeqNum As Boolean
        Get
            Return True
        End Get
    End Property

End Class
