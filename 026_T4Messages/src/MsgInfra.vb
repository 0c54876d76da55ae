' Encodes, decodes and traces a subscription request and its response. The request body after the
' request header is a 4-byte SubscriptionScope, a 1-byte RefApplID and 3 pad bytes; the response
' body after the response header is the 4-byte ApplSubID and 4 pad bytes. Every listed
' MessageVersion uses the same layout in each class, and a version not listed writes or reads no
' bytes at all. BuildMessageXML traces the header and then the body fields as attributes.
Imports System.IO

<System.CLSCompliant(False)> _
Public Class MsgEurexETISubscribe
    Inherits MsgEurexETIBase

#Region " Member Variables "

    ''' <summary>
    ''' Nullable so that Nothing means not set; InitMessageData resets both.
    ''' </summary>
    Public SubscriptionScope As UInt32?
    Public RefApplID As Byte?

#End Region

#Region " Constructors "

    '/ <summary>
    '/ MessageCategory = MessageCategory.Misc
    '/ </summary>
    Public Sub New()
        MyBase.New(MessageType.EurexETISubscribe, MessageCategory.Misc)
    End Sub

    Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
        MyBase.New(MessageType.EurexETISubscribe, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

#End Region

#Region " Public Overrides "

    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()

        SubscriptionScope = Nothing
        RefApplID = Nothing

    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMS As New MemoryStream
        Dim oBW As New BinaryWriter(oMS, System.Text.Encoding.UTF8)

        Select Case MessageVersion
            Case 1
                WriteRequestHeader(oBW)

                ' By the widths passed, 4 + 1 + 3 = 8, keeping the body a multiple of 8.
                ETIWriteUInt32(oBW, SubscriptionScope)
                ETIWriteUInt8(oBW, RefApplID)
                ETIWritePad(oBW, 3)

            Case 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 131, 140
                WriteRequestHeader(oBW)

                ETIWriteUInt32(oBW, SubscriptionScope)
                ETIWriteUInt8(oBW, RefApplID)
                ETIWritePad(oBW, 3)

        End Select

        Return oMS.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData As Byte())
        Dim oMS As New MemoryStream(pbData)
        Dim oBR As New BinaryReader(oMS, System.Text.Encoding.UTF8)

        Select Case MessageVersion
            Case 1
                ReadRequestHeader(oBR)

                ' Read order must match the writer above, the 3 pad bytes included.
                SubscriptionScope = ETIReadUInt32(oBR)
                RefApplID = ETIReadUInt8(oBR)
                ETIReadPad(oBR, 3)

            Case 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 131, 140
                ReadRequestHeader(oBR)

                SubscriptionScope = ETIReadUInt32(oBR)
                RefApplID = ETIReadUInt8(oBR)
                ETIReadPad(oBR, 3)

        End Select
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oDoc As New System.Xml.XmlDocument
        Dim oXT As System.Xml.XmlNode = oDoc.CreateNode(System.Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        oDoc.AppendChild(oXT)

        TraceRequestHeader(oXT)

        XMLUtil.SaveAttribute(oXT, "SubscriptionScope", SubscriptionScope)
        XMLUtil.SaveAttribute(oXT, "RefApplID", RefApplID)

        Return oXT.OuterXml
    End Function

    ''' <summary>
    ''' True for the subscription request.
    ''' </summary>
    Public Overrides ReadOnly Property UsesMsgSeqNum() As Boolean
        Get
            Return True
        End Get
    End Property

#End Region

End Class

<System.CLSCompliant(False)> _
Public Class MsgEurexETISubscribeResponse
    Inherits MsgEurexETIBase

#Region " Member Variables "

    ' no member variables

#End Region

#Region " Constructors "

    '/ <summary>
    '/ MessageCategory = MessageCategory.Misc
    '/ </summary>
    Public Sub New()
        MyBase.New(MessageType.EurexETISubscribeResponse, MessageCategory.Misc)
    End Sub

    Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
        MyBase.New(MessageType.EurexETISubscribeResponse, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

#End Region

#Region " Public Overrides "

    ''' <summary>
    ''' The response declares no fields of its own; ApplSubID, which it writes and reads, is not
    ''' declared in this class and is not cleared here.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()

        ' no member variables

    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMS As New MemoryStream
        Dim oBW As New BinaryWriter(oMS, System.Text.Encoding.UTF8)

        Select Case MessageVersion
            Case 1
                WriteResponseHeader(oBW)

                ' 4-byte ApplSubID plus 4 pad bytes make one 8-byte block after the response
                ' header.
                ETIWriteUInt32(oBW, ApplSubID)
                ETIWritePad(oBW, 4)

            Case 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 131, 140
                WriteResponseHeader(oBW)

                ETIWriteUInt32(oBW, ApplSubID)
                ETIWritePad(oBW, 4)

        End Select

        Return oMS.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData As Byte())
        Dim oMS As New MemoryStream(pbData)
        Dim oBR As New BinaryReader(oMS, System.Text.Encoding.UTF8)

        Select Case MessageVersion
            Case 1
                ReadResponseHeader(oBR)

                ' ApplSubID is the only body field that parsing sets; the 4 pad bytes are then
                ' skipped.
                ApplSubID = ETIReadUInt32(oBR)
                ETIReadPad(oBR, 4)

            Case 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 131, 140
                ReadResponseHeader(oBR)

                ApplSubID = ETIReadUInt32(oBR)
                ETIReadPad(oBR, 4)

        End Select
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oDoc As New System.Xml.XmlDocument
        Dim oXT As System.Xml.XmlNode = oDoc.CreateNode(System.Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        oDoc.AppendChild(oXT)

        TraceResponseHeader(oXT)

        ' ApplSubID is added after the response header, as on the wire.
        XMLUtil.SaveAttribute(oXT, "ApplSubID", ApplSubID)

        Return oXT.OuterXml
    End Function

    ''' <summary>
    ''' True for the subscription response as well.
    ''' </summary>
    Public Overrides ReadOnly Property UsesMsgSeqNum() As Boolean
        Get
            Return True
        End Get
    End Property

#End Region

End Class
