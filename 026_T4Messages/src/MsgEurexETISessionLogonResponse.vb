' Encodes, decodes and traces the session logon response, whose body after the response header
' carries throttle limits, heartbeat interval, session instance, trading mode and application
' version strings, and from version 111 a public key. Field order and padding differ between
' groups of MessageVersion values, so BuildMessageBytes and ParseMessageBytes must keep identical
' Case groups and identical field order within each. A field that a version's layout lacks is
' neither written nor assigned by parsing. BuildMessageXML emits every field whatever the version.
Imports System.IO

<System.CLSCompliant(False)> _
Public Class MsgEurexETISessionLogonResponse
    Inherits MsgEurexETIBase

#Region " Member Variables "

    ''' <summary>
    ''' Nullable so that Nothing means not set; which fields the wire carries depends on the version
    ''' groups below, for example MarketID only from version 50 and the public-key fields only from
    ''' 111.
    ''' </summary>
    Public ThrottleTimeInterval As Long?
    Public ThrottleNoMsgs As UInt32?
    Public ThrottleDisconnectLimit As UInt32?
    Public HeartBtInt As UInt32?
    Public SessionInstanceID As UInt32?
    Public TradSesMode As Byte?
    Public DefaultCstmApplVerID As String
    Public DefaultCstmApplVerSubID As String
    Public MarketID As UInt16?
    Public LatestPublicKeySeqNo As UInt32?
    ''' <summary>
    ''' Used as the PublicKey width both when writing and when reading; it is not derived from
    ''' PublicKey, so a caller building version 111 or later must set it to match the key.
    ''' </summary>
    Public PublicKeyLen As UInt16?
    Public PublicKey As String

#End Region

#Region " Constructors "

    '/ <summary>
    '/ MessageCategory = MessageCategory.Misc
    '/ </summary>
    Public Sub New()
        MyBase.New(MessageType.EurexETISessionLogonResponse, MessageCategory.Misc)
    End Sub

    Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
        MyBase.New(MessageType.EurexETISessionLogonResponse, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

#End Region

#Region " Public Overrides "

    ''' <summary>
    ''' Resets every body field to Nothing; when this runs before parsing, fields missing from the
    ''' received version stay Nothing instead of keeping earlier values.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()

        ThrottleTimeInterval = Nothing
        ThrottleNoMsgs = Nothing
        ThrottleDisconnectLimit = Nothing
        HeartBtInt = Nothing
        SessionInstanceID = Nothing
        TradSesMode = Nothing
        DefaultCstmApplVerID = Nothing
        DefaultCstmApplVerSubID = Nothing
        MarketID = Nothing
        LatestPublicKeySeqNo = Nothing
        PublicKeyLen = Nothing
        PublicKey = Nothing

        ' PartitionID is not declared in this class; it is carried on the wire only by version 140
        ' but is cleared and traced for all versions.
        PartitionID = Nothing

    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMS As New MemoryStream
        Dim oBW As New BinaryWriter(oMS, System.Text.Encoding.UTF8)

        Select Case MessageVersion
            ' Versions 1 through 40 share this layout: by the widths passed, 8 + 4*4 + 1 + 30 + 1
            ' = 56 body bytes, the final pad reaching a multiple of 8.
            Case 1
                WriteResponseHeader(oBW)

                ETIWriteInt64(oBW, ThrottleTimeInterval)
                ETIWriteUInt32(oBW, ThrottleNoMsgs)
                ETIWriteUInt32(oBW, ThrottleDisconnectLimit)
                ETIWriteUInt32(oBW, HeartBtInt)
                ETIWriteUInt32(oBW, SessionInstanceID)
                ETIWriteUInt8(oBW, TradSesMode)
                ETIWriteTerminableString(oBW, DefaultCstmApplVerID, 30)
                ETIWritePad(oBW, 1)

            Case 2, 25, 30, 40
                WriteResponseHeader(oBW)

                ETIWriteInt64(oBW, ThrottleTimeInterval)
                ETIWriteUInt32(oBW, ThrottleNoMsgs)
                ETIWriteUInt32(oBW, ThrottleDisconnectLimit)
                ETIWriteUInt32(oBW, HeartBtInt)
                ETIWriteUInt32(oBW, SessionInstanceID)
                ETIWriteUInt8(oBW, TradSesMode)
                ETIWriteTerminableString(oBW, DefaultCstmApplVerID, 30)
                ETIWritePad(oBW, 1)

            ' Version 50 inserts the 2-byte MarketID before TradSesMode and widens the trailing
            ' pad to 7: 8 + 16 + 2 + 1 + 30 + 7 = 64.
            Case 50
                WriteResponseHeader(oBW)

                ETIWriteInt64(oBW, ThrottleTimeInterval)
                ETIWriteUInt32(oBW, ThrottleNoMsgs)
                ETIWriteUInt32(oBW, ThrottleDisconnectLimit)
                ETIWriteUInt32(oBW, HeartBtInt)
                ETIWriteUInt32(oBW, SessionInstanceID)
                ETIWriteUInt16(oBW, MarketID)
                ETIWriteUInt8(oBW, TradSesMode)
                ETIWriteTerminableString(oBW, DefaultCstmApplVerID, 30)
                ETIWritePad(oBW, 7)

            ' From version 60 the 5-character DefaultCstmApplVerSubID takes 5 of those 7 pad
            ' bytes, leaving 2, so the total stays 64.
            Case 60, 61, 70, 71, 80, 81, 90, 91, 100, 101, 110
                WriteResponseHeader(oBW)

                ETIWriteInt64(oBW, ThrottleTimeInterval)
                ETIWriteUInt32(oBW, ThrottleNoMsgs)
                ETIWriteUInt32(oBW, ThrottleDisconnectLimit)
                ETIWriteUInt32(oBW, HeartBtInt)
                ETIWriteUInt32(oBW, SessionInstanceID)
                ETIWriteUInt16(oBW, MarketID)
                ETIWriteUInt8(oBW, TradSesMode)
                ETIWriteTerminableString(oBW, DefaultCstmApplVerID, 30)
                ETIWriteString(oBW, DefaultCstmApplVerSubID, 5)
                ETIWritePad(oBW, 2)

            ' Versions 111 to 131 add LatestPublicKeySeqNo and PublicKeyLen ahead of MarketID and
            ' put PublicKey after the version strings, then 6 pad bytes: by the widths passed, 74
            ' bytes plus the key length.
            Case 111, 120, 121, 130, 131
                WriteResponseHeader(oBW)

                ETIWriteInt64(oBW, ThrottleTimeInterval)
                ETIWriteUInt32(oBW, ThrottleNoMsgs)
                ETIWriteUInt32(oBW, ThrottleDisconnectLimit)
                ETIWriteUInt32(oBW, HeartBtInt)
                ETIWriteUInt32(oBW, SessionInstanceID)
                ETIWriteUInt32(oBW, LatestPublicKeySeqNo)
                ETIWriteUInt16(oBW, PublicKeyLen)
                ETIWriteUInt16(oBW, MarketID)
                ETIWriteUInt8(oBW, TradSesMode)
                ETIWriteTerminableString(oBW, DefaultCstmApplVerID, 30)
                ETIWriteString(oBW, DefaultCstmApplVerSubID, 5)
                ' PublicKeyLen.Value throws InvalidOperationException when PublicKeyLen is
                ' Nothing, so it must be set before building these versions.
                ETIWriteString(oBW, PublicKey, PublicKeyLen.Value)
                ETIWritePad(oBW, 6)

            ' Version 140 drops the trailing pad and places PartitionID between the version
            ' strings and the key: 70 bytes plus the key length.
            Case 140
                WriteResponseHeader(oBW)

                ETIWriteInt64(oBW, ThrottleTimeInterval)
                ETIWriteUInt32(oBW, ThrottleNoMsgs)
                ETIWriteUInt32(oBW, ThrottleDisconnectLimit)
                ETIWriteUInt32(oBW, HeartBtInt)
                ETIWriteUInt32(oBW, SessionInstanceID)
                ETIWriteUInt32(oBW, LatestPublicKeySeqNo)
                ETIWriteUInt16(oBW, PublicKeyLen)
                ETIWriteUInt16(oBW, MarketID)
                ETIWriteUInt8(oBW, TradSesMode)
                ETIWriteTerminableString(oBW, DefaultCstmApplVerID, 30)
                ETIWriteString(oBW, DefaultCstmApplVerSubID, 5)
                ETIWriteUInt16(oBW, PartitionID)
                ETIWriteString(oBW, PublicKey, PublicKeyLen.Value)

        End Select
        Return oMS.ToArray()
    End Function

    ''' <summary>
    ''' Each Case must read exactly what the matching Case in BuildMessageBytes writes, pad bytes
    ''' included, or every later field is read from the wrong offset.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData As Byte())
        Dim oMS As New MemoryStream(pbData)
        Dim oBR As New BinaryReader(oMS, System.Text.Encoding.UTF8)

        Select Case MessageVersion
            Case 1
                ReadResponseHeader(oBR)

                ThrottleTimeInterval = ETIReadInt64(oBR)
                ThrottleNoMsgs = ETIReadUInt32(oBR)
                ThrottleDisconnectLimit = ETIReadUInt32(oBR)
                HeartBtInt = ETIReadUInt32(oBR)
                SessionInstanceID = ETIReadUInt32(oBR)
                TradSesMode = ETIReadUInt8(oBR)
                DefaultCstmApplVerID = ETIReadTerminableString(oBR, 30)
                ETIReadPad(oBR, 1)

            Case 2, 25, 30, 40
                ReadResponseHeader(oBR)

                ThrottleTimeInterval = ETIReadInt64(oBR)
                ThrottleNoMsgs = ETIReadUInt32(oBR)
                ThrottleDisconnectLimit = ETIReadUInt32(oBR)
                HeartBtInt = ETIReadUInt32(oBR)
                SessionInstanceID = ETIReadUInt32(oBR)
                TradSesMode = ETIReadUInt8(oBR)
                DefaultCstmApplVerID = ETIReadTerminableString(oBR, 30)
                ETIReadPad(oBR, 1)

            Case 50
                ReadResponseHeader(oBR)

                ThrottleTimeInterval = ETIReadInt64(oBR)
                ThrottleNoMsgs = ETIReadUInt32(oBR)
                ThrottleDisconnectLimit = ETIReadUInt32(oBR)
                HeartBtInt = ETIReadUInt32(oBR)
                SessionInstanceID = ETIReadUInt32(oBR)
                MarketID = ETIReadUInt16(oBR)
                TradSesMode = ETIReadUInt8(oBR)
                DefaultCstmApplVerID = ETIReadTerminableString(oBR, 30)
                ETIReadPad(oBR, 7)

            Case 60, 61, 70, 71, 80, 81, 90, 91, 100, 101, 110
                ReadResponseHeader(oBR)

                ThrottleTimeInterval = ETIReadInt64(oBR)
                ThrottleNoMsgs = ETIReadUInt32(oBR)
                ThrottleDisconnectLimit = ETIReadUInt32(oBR)
                HeartBtInt = ETIReadUInt32(oBR)
                SessionInstanceID = ETIReadUInt32(oBR)
                MarketID = ETIReadUInt16(oBR)
                TradSesMode = ETIReadUInt8(oBR)
                DefaultCstmApplVerID = ETIReadTerminableString(oBR, 30)
                DefaultCstmApplVerSubID = ETIReadString(oBR, 5)
                ETIReadPad(oBR, 2)

            Case 111, 120, 121, 130, 131
                ReadResponseHeader(oBR)

                ThrottleTimeInterval = ETIReadInt64(oBR)
                ThrottleNoMsgs = ETIReadUInt32(oBR)
                ThrottleDisconnectLimit = ETIReadUInt32(oBR)
                HeartBtInt = ETIReadUInt32(oBR)
                SessionInstanceID = ETIReadUInt32(oBR)
                LatestPublicKeySeqNo = ETIReadUInt32(oBR)
                ' PublicKeyLen is read here, several fields before the key itself, and its value
                ' sets how many characters the key read takes at the end.
                PublicKeyLen = ETIReadUInt16(oBR)
                MarketID = ETIReadUInt16(oBR)
                TradSesMode = ETIReadUInt8(oBR)
                DefaultCstmApplVerID = ETIReadTerminableString(oBR, 30)
                DefaultCstmApplVerSubID = ETIReadString(oBR, 5)
                PublicKey = ETIReadString(oBR, PublicKeyLen.Value)
                ETIReadPad(oBR, 6)

            Case 140
                ReadResponseHeader(oBR)

                ThrottleTimeInterval = ETIReadInt64(oBR)
                ThrottleNoMsgs = ETIReadUInt32(oBR)
                ThrottleDisconnectLimit = ETIReadUInt32(oBR)
                HeartBtInt = ETIReadUInt32(oBR)
                SessionInstanceID = ETIReadUInt32(oBR)
                LatestPublicKeySeqNo = ETIReadUInt32(oBR)
                PublicKeyLen = ETIReadUInt16(oBR)
                MarketID = ETIReadUInt16(oBR)
                TradSesMode = ETIReadUInt8(oBR)
                DefaultCstmApplVerID = ETIReadTerminableString(oBR, 30)
                DefaultCstmApplVerSubID = ETIReadString(oBR, 5)
                ' Only version 140 fills PartitionID from the wire; other versions leave it as it
                ' was, which is Nothing after InitMessageData.
                PartitionID = ETIReadUInt16(oBR)
                PublicKey = ETIReadString(oBR, PublicKeyLen.Value)

        End Select
    End Sub

    ''' <summary>
    ''' Every field goes to SaveAttribute whatever the version, so fields the version lacks are
    ''' passed with whatever value InitMessageData or the caller left.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim oDoc As New System.Xml.XmlDocument
        Dim oXT As System.Xml.XmlNode = oDoc.CreateNode(System.Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        oDoc.AppendChild(oXT)

        TraceResponseHeader(oXT)

        XMLUtil.SaveAttribute(oXT, "ThrottleTimeInterval", ThrottleTimeInterval)
        XMLUtil.SaveAttribute(oXT, "ThrottleNoMsgs", ThrottleNoMsgs)
        XMLUtil.SaveAttribute(oXT, "ThrottleDisconnectLimit", ThrottleDisconnectLimit)
        XMLUtil.SaveAttribute(oXT, "HeartBtInt", HeartBtInt)
        XMLUtil.SaveAttribute(oXT, "SessionInstanceID", SessionInstanceID)
        XMLUtil.SaveAttribute(oXT, "TradSesMode", TradSesMode)
        XMLUtil.SaveAttribute(oXT, "DefaultCstmApplVerID", DefaultCstmApplVerID)
        XMLUtil.SaveAttribute(oXT, "DefaultCstmApplVerSubID", DefaultCstmApplVerSubID)
        XMLUtil.SaveAttribute(oXT, "MarketID", MarketID)
        XMLUtil.SaveAttribute(oXT, "LatestPublicKeySeqNo", LatestPublicKeySeqNo)
        XMLUtil.SaveAttribute(oXT, "PublicKeyLen", PublicKeyLen)
        XMLUtil.SaveAttribute(oXT, "PublicKey", PublicKey)
        XMLUtil.SaveAttribute(oXT, "PartitionID", PartitionID)

        Return oXT.OuterXml
    End Function

    ''' <summary>
    ''' True for the logon response as well.
    ''' </summary>
    Public Overrides ReadOnly Property UsesMsgSeqNum() As Boolean
        Get
            Return True
        End Get
    End Property

#End Region

End Class
