' Encodes and decodes the session-level messages of a binary trading protocol: logon and logout
' with their replies, a server-sent logout notice, and a subscription with its reply. Each message
' is a subclass of MsgEurexETIBase that holds its body as public fields, resets them in
' InitMessageData, writes them after a request, response or notification header in
' BuildMessageBytes, and reads them back in the same order in ParseMessageBytes. Both directions
' pick a layout from MessageVersion through Select Case, and a version in no Case list writes and
' reads nothing. BuildMessageXML renders the header and the same fields as attributes of one
' element for trace output.
Option Explicit On
Option Strict On
Option Infer Off

Imports System.IO

''' <summary>
''' Logon message
''' </summary>
''' <remarks>Direction Client -> Server</remarks>
<CLSCompliant(False)>
Public Class MsgEurexETISessionLogon
    Inherits MsgEurexETIBase

    ''' <summary>
    ''' Body fields are nullable so Nothing can stand for an unset value. Nothing is also the state
    ''' InitMessageData leaves them in, and each field is handed as it stands to the matching
    ''' ETIWrite helper.
    ''' </summary>
    Public HeartBtInt As UInt32?
    Public PartyIDSessionID As UInt32?
    Public DefaultCstmApplVerID As String
    ''' <summary>
    ''' Written on the wire as a terminable string 32 wide, but BuildMessageXML masks it, so the
    ''' trace never shows the value.
    ''' </summary>
    Public Password As String
    Public ApplUsageOrders As Char?
    Public ApplUsageQuotes As Char?
    Public OrderRoutingIndicator As Char?
    Public FIXEngineName As String
    Public FIXEngineVersion As String
    Public FIXEngineVendor As String
    Public ApplicationSystemName As String
    Public ApplicationSystemVersion As String
    Public ApplicationSystemVendor As String

    ''' <summary>
    ''' Constructor for building an outgoing logon: it passes only the type and category to the base
    ''' and sets no field itself.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.EurexETISessionLogon, MessageCategory.Misc)
        ' NO other code here, not even Init, do all of that in the InitMessage() function
    End Sub

    ''' <summary>
    ''' Constructor for received data: it hands the wire version and raw bytes to the base
    ''' constructor, and ParseMessageBytes later chooses its layout from MessageVersion.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.EurexETISessionLogon, MessageCategory.Misc, piMessageVersion, _
               pbData)
    End Sub

    ''' <summary>
    ''' The base reset runs first, then every body field is cleared, so a reused instance carries no
    ''' value over from an earlier logon.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
        HeartBtInt = Nothing
        PartyIDSessionID = Nothing
        DefaultCstmApplVerID = Nothing
        Password = Nothing
        ApplUsageOrders = Nothing
        ApplUsageQuotes = Nothing
        OrderRoutingIndicator = Nothing
        FIXEngineName = Nothing
        FIXEngineVersion = Nothing
        FIXEngineVendor = Nothing
        ApplicationSystemName = Nothing
        ApplicationSystemVersion = Nothing
        ApplicationSystemVendor = Nothing
    End Sub

    ''' <summary>
    ''' The header and then the body are written into a fresh MemoryStream. ParseMessageBytes reads
    ''' purely by position, so the field order and widths here must stay identical to it.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim liMessageVersion As Short = Me.MessageVersion

        Dim ms As MemoryStream = New MemoryStream
        Dim bw As BinaryWriter = New BinaryWriter(ms, System.Text.Encoding.UTF8)

        ' Version 1 and the later versions listed share one layout. A version in neither list
        ' writes nothing, so ms.ToArray returns an empty array.
        Select Case liMessageVersion
            Case 1
                WriteRequestHeader(bw)

                ETIWriteUInt32(bw, HeartBtInt)
                ETIWriteUInt32(bw, PartyIDSessionID)
                ' The widths 4+4+30+32+1+1+1 plus six strings of 30 add to 253, and the 3-byte pad
                ' at the end brings the body to 256, a multiple of 8.
                ETIWriteTerminableString(bw, DefaultCstmApplVerID, 30)
                ETIWriteTerminableString(bw, Password, 32)
                ETIWriteChar(bw, ApplUsageOrders)
                ETIWriteChar(bw, ApplUsageQuotes)
                ETIWriteChar(bw, OrderRoutingIndicator)
                ETIWriteTerminableString(bw, FIXEngineName, 30)
                ETIWriteTerminableString(bw, FIXEngineVersion, 30)
                ETIWriteTerminableString(bw, FIXEngineVendor, 30)
                ETIWriteTerminableString(bw, ApplicationSystemName, 30)
                ETIWriteTerminableString(bw, ApplicationSystemVersion, 30)
                ETIWriteTerminableString(bw, ApplicationSystemVendor, 30)
                ETIWritePad(bw, 3)

            ' Same sequence as version 1. Changing one branch without the other splits the layouts
            ' by version.
            Case 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100
                WriteRequestHeader(bw)

                ETIWriteUInt32(bw, HeartBtInt)
                ETIWriteUInt32(bw, PartyIDSessionID)
                ETIWriteTerminableString(bw, DefaultCstmApplVerID, 30)
                ETIWriteTerminableString(bw, Password, 32)
                ETIWriteChar(bw, ApplUsageOrders)
                ETIWriteChar(bw, ApplUsageQuotes)
                ETIWriteChar(bw, OrderRoutingIndicator)
                ETIWriteTerminableString(bw, FIXEngineName, 30)
                ETIWriteTerminableString(bw, FIXEngineVersion, 30)
                ETIWriteTerminableString(bw, FIXEngineVendor, 30)
                ETIWriteTerminableString(bw, ApplicationSystemName, 30)
                ETIWriteTerminableString(bw, ApplicationSystemVersion, 30)
                ETIWriteTerminableString(bw, ApplicationSystemVendor, 30)
                ETIWritePad(bw, 3)

        End Select

        ' The returned array holds everything written, with the header before the body.
        Return ms.ToArray
    End Function

    ''' <summary>
    ''' Reads from the start of pbData, header first, then the fields in exactly the order and
    ''' widths that BuildMessageBytes wrote them.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim liMessageVersion As Short = Me.MessageVersion

        Dim ms As MemoryStream = New MemoryStream(pbData)
        Dim br As BinaryReader = New BinaryReader(ms, System.Text.Encoding.UTF8)

        ' For a version outside both lists nothing is read, and the fields keep whatever values
        ' they already held.
        Select Case liMessageVersion
            Case 1
                ReadRequestHeader(br)

                HeartBtInt = ETIReadUInt32(br)
                PartyIDSessionID = ETIReadUInt32(br)
                DefaultCstmApplVerID = ETIReadTerminableString(br, 30)
                Password = ETIReadTerminableString(br, 32)
                ApplUsageOrders = ETIReadChar(br)
                ApplUsageQuotes = ETIReadChar(br)
                OrderRoutingIndicator = ETIReadChar(br)
                FIXEngineName = ETIReadTerminableString(br, 30)
                FIXEngineVersion = ETIReadTerminableString(br, 30)
                FIXEngineVendor = ETIReadTerminableString(br, 30)
                ApplicationSystemName = ETIReadTerminableString(br, 30)
                ApplicationSystemVersion = ETIReadTerminableString(br, 30)
                ApplicationSystemVendor = ETIReadTerminableString(br, 30)
                ' Consumes the 3 trailing pad bytes so the reader ends at the same offset the
                ' writer did.
                ETIReadPad(br, 3)

            Case 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100
                ReadRequestHeader(br)

                HeartBtInt = ETIReadUInt32(br)
                PartyIDSessionID = ETIReadUInt32(br)
                DefaultCstmApplVerID = ETIReadTerminableString(br, 30)
                Password = ETIReadTerminableString(br, 32)
                ApplUsageOrders = ETIReadChar(br)
                ApplUsageQuotes = ETIReadChar(br)
                OrderRoutingIndicator = ETIReadChar(br)
                FIXEngineName = ETIReadTerminableString(br, 30)
                FIXEngineVersion = ETIReadTerminableString(br, 30)
                FIXEngineVendor = ETIReadTerminableString(br, 30)
                ApplicationSystemName = ETIReadTerminableString(br, 30)
                ApplicationSystemVersion = ETIReadTerminableString(br, 30)
                ApplicationSystemVendor = ETIReadTerminableString(br, 30)
                ETIReadPad(br, 3)

        End Select
    End Sub

    ''' <summary>
    ''' Builds a trace view: one element named from MessageType.ToString(), with the header
    ''' attributes first and then one attribute per body field.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim oDoc As System.Xml.XmlDocument = new System.Xml.XmlDocument()
        Dim oRoot As System.Xml.XmlNode = oDoc.CreateNode(System.Xml.XmlNodeType.Element, MessageType.ToString(), "")
        oDoc.AppendChild(oRoot)

        TraceRequestHeader(oRoot)
        XMLUtil.SaveAttribute(oRoot, "HeartBtInt", HeartBtInt)
        XMLUtil.SaveAttribute(oRoot, "PartyIDSessionID", PartyIDSessionID)
        XMLUtil.SaveAttribute(oRoot, "DefaultCstmApplVerID", DefaultCstmApplVerID)
        ' A Nothing password stays Nothing. Any other value is replaced by eight asterisks, so the
        ' trace shows whether a password was set but never its text.
        XMLUtil.SaveAttribute(oRoot, "Password", If(Password Is Nothing, CStr(Nothing), "********"))
        XMLUtil.SaveAttribute(oRoot, "ApplUsageOrders", ApplUsageOrders)
        XMLUtil.SaveAttribute(oRoot, "ApplUsageQuotes", ApplUsageQuotes)
        XMLUtil.SaveAttribute(oRoot, "OrderRoutingIndicator", OrderRoutingIndicator)
        XMLUtil.SaveAttribute(oRoot, "FIXEngineName", FIXEngineName)
        XMLUtil.SaveAttribute(oRoot, "FIXEngineVersion", FIXEngineVersion)
        XMLUtil.SaveAttribute(oRoot, "FIXEngineVendor", FIXEngineVendor)
        XMLUtil.SaveAttribute(oRoot, "ApplicationSystemName", ApplicationSystemName)
        XMLUtil.SaveAttribute(oRoot, "ApplicationSystemVersion", ApplicationSystemVersion)
        XMLUtil.SaveAttribute(oRoot, "ApplicationSystemVendor", ApplicationSystemVendor)

        Return oRoot.OuterXml
    End Function

    ''' <summary>
    ''' Overrides the base property with True for this message type.
    ''' </summary>
    Public Overrides ReadOnly Property UsesMsgSeqNum() As Boolean
        Get
            Return True
        End Get
    End Property

End Class

''' <remarks>Direction Server -> Client</remarks>
<CLSCompliant(False)>
Public Class MsgEurexETISessionLogonResponse
    Inherits MsgEurexETIBase

    ''' <summary>
    ''' MarketID and DefaultCstmApplVerSubID occur only in the later layouts. Versions 1 to 40
    ''' neither write nor read them.
    ''' </summary>
    Public ThrottleTimeInterval As Int64?
    Public ThrottleNoMsgs As UInt32?
    Public ThrottleDisconnectLimit As UInt32?
    Public HeartBtInt As UInt32?
    Public SessionInstanceID As UInt32?
    Public TradSesMode As Byte?
    Public DefaultCstmApplVerID As String
    Public DefaultCstmApplVerSubID As String
    Public MarketID As UInt16?

    Public Sub New()
        MyBase.New(MessageType.EurexETISessionLogonResponse, MessageCategory.Misc)
        ' NO other code here, not even Init, do all of that in the InitMessage() function
    End Sub

    ''' <summary>
    ''' Raw-data constructor. The version it receives decides which of the four layouts
    ''' ParseMessageBytes uses.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.EurexETISessionLogonResponse, MessageCategory.Misc, piMessageVersion, _
               pbData)
    End Sub

    ''' <summary>
    ''' Clears every reply field after the base reset, including the two that older versions never
    ''' touch.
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
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim liMessageVersion As Short = Me.MessageVersion

        Dim ms As MemoryStream = New MemoryStream
        Dim bw As BinaryWriter = New BinaryWriter(ms, System.Text.Encoding.UTF8)

        ' Layouts grow by version: 1 through 40 share one, 50 inserts MarketID, and 60 onward also
        ' adds DefaultCstmApplVerSubID.
        Select Case liMessageVersion
            Case 1
                WriteResponseHeader(bw)

                ' The fields take 8+4+4+4+4+1+30 = 55 bytes, and the single pad byte makes the
                ' body 56.
                ETIWriteInt64(bw, ThrottleTimeInterval)
                ETIWriteUInt32(bw, ThrottleNoMsgs)
                ETIWriteUInt32(bw, ThrottleDisconnectLimit)
                ETIWriteUInt32(bw, HeartBtInt)
                ETIWriteUInt32(bw, SessionInstanceID)
                ETIWriteUInt8(bw, TradSesMode)
                ETIWriteTerminableString(bw, DefaultCstmApplVerID, 30)
                ETIWritePad(bw, 1)

            Case 2, 25, 30, 40
                WriteResponseHeader(bw)

                ETIWriteInt64(bw, ThrottleTimeInterval)
                ETIWriteUInt32(bw, ThrottleNoMsgs)
                ETIWriteUInt32(bw, ThrottleDisconnectLimit)
                ETIWriteUInt32(bw, HeartBtInt)
                ETIWriteUInt32(bw, SessionInstanceID)
                ETIWriteUInt8(bw, TradSesMode)
                ETIWriteTerminableString(bw, DefaultCstmApplVerID, 30)
                ETIWritePad(bw, 1)

            ' Inserting the 2-byte MarketID raises the fields to 57 bytes, so the pad grows to 7
            ' to keep the body at 64.
            Case 50
                WriteResponseHeader(bw)

                ETIWriteInt64(bw, ThrottleTimeInterval)
                ETIWriteUInt32(bw, ThrottleNoMsgs)
                ETIWriteUInt32(bw, ThrottleDisconnectLimit)
                ETIWriteUInt32(bw, HeartBtInt)
                ETIWriteUInt32(bw, SessionInstanceID)
                ' MarketID goes before TradSesMode here, not where its declaration sits.
                ' Reordering to match the field list would misalign every later field.
                ETIWriteUInt16(bw, MarketID)
                ETIWriteUInt8(bw, TradSesMode)
                ETIWriteTerminableString(bw, DefaultCstmApplVerID, 30)
                ETIWritePad(bw, 7)

            ' The 5-wide DefaultCstmApplVerSubID takes 5 of the 7 pad bytes of version 50, leaving
            ' a 2-byte pad and the same 64-byte body.
            Case 60, 61, 70, 71, 80, 81, 90, 91, 100
                WriteResponseHeader(bw)

                ETIWriteInt64(bw, ThrottleTimeInterval)
                ETIWriteUInt32(bw, ThrottleNoMsgs)
                ETIWriteUInt32(bw, ThrottleDisconnectLimit)
                ETIWriteUInt32(bw, HeartBtInt)
                ETIWriteUInt32(bw, SessionInstanceID)
                ETIWriteUInt16(bw, MarketID)
                ETIWriteUInt8(bw, TradSesMode)
                ETIWriteTerminableString(bw, DefaultCstmApplVerID, 30)
                ' Written with ETIWriteString rather than the terminable variant used for
                ' DefaultCstmApplVerID, and the parser pairs it with ETIReadString.
                ETIWriteString(bw, DefaultCstmApplVerSubID, 5)
                ETIWritePad(bw, 2)

        End Select

        Return ms.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim liMessageVersion As Short = Me.MessageVersion

        Dim ms As MemoryStream = New MemoryStream(pbData)
        Dim br As BinaryReader = New BinaryReader(ms, System.Text.Encoding.UTF8)

        ' Each branch mirrors its BuildMessageBytes counterpart field for field, and the pad reads
        ' keep the offsets aligned.
        Select Case liMessageVersion
            Case 1
                ReadResponseHeader(br)

                ThrottleTimeInterval = ETIReadInt64(br)
                ThrottleNoMsgs = ETIReadUInt32(br)
                ThrottleDisconnectLimit = ETIReadUInt32(br)
                HeartBtInt = ETIReadUInt32(br)
                SessionInstanceID = ETIReadUInt32(br)
                TradSesMode = ETIReadUInt8(br)
                DefaultCstmApplVerID = ETIReadTerminableString(br, 30)
                ETIReadPad(br, 1)

            Case 2, 25, 30, 40
                ReadResponseHeader(br)

                ThrottleTimeInterval = ETIReadInt64(br)
                ThrottleNoMsgs = ETIReadUInt32(br)
                ThrottleDisconnectLimit = ETIReadUInt32(br)
                HeartBtInt = ETIReadUInt32(br)
                SessionInstanceID = ETIReadUInt32(br)
                TradSesMode = ETIReadUInt8(br)
                DefaultCstmApplVerID = ETIReadTerminableString(br, 30)
                ETIReadPad(br, 1)

            Case 50
                ReadResponseHeader(br)

                ThrottleTimeInterval = ETIReadInt64(br)
                ThrottleNoMsgs = ETIReadUInt32(br)
                ThrottleDisconnectLimit = ETIReadUInt32(br)
                HeartBtInt = ETIReadUInt32(br)
                SessionInstanceID = ETIReadUInt32(br)
                ' Read before TradSesMode, matching the writer's order for version 50.
                MarketID = ETIReadUInt16(br)
                TradSesMode = ETIReadUInt8(br)
                DefaultCstmApplVerID = ETIReadTerminableString(br, 30)
                ETIReadPad(br, 7)

            Case 60, 61, 70, 71, 80, 81, 90, 91, 100
                ReadResponseHeader(br)

                ThrottleTimeInterval = ETIReadInt64(br)
                ThrottleNoMsgs = ETIReadUInt32(br)
                ThrottleDisconnectLimit = ETIReadUInt32(br)
                HeartBtInt = ETIReadUInt32(br)
                SessionInstanceID = ETIReadUInt32(br)
                MarketID = ETIReadUInt16(br)
                TradSesMode = ETIReadUInt8(br)
                DefaultCstmApplVerID = ETIReadTerminableString(br, 30)
                ' Only versions 60 and later read this field. Earlier versions leave it untouched.
                DefaultCstmApplVerSubID = ETIReadString(br, 5)
                ETIReadPad(br, 2)

        End Select
    End Sub

    ''' <summary>
    ''' MarketID and DefaultCstmApplVerSubID are saved whatever the version. Under versions 1 to 40
    ''' they show the field values as they stand, because those layouts never set them.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim oDoc As System.Xml.XmlDocument = new System.Xml.XmlDocument()
        Dim oRoot As System.Xml.XmlNode = oDoc.CreateNode(System.Xml.XmlNodeType.Element, MessageType.ToString(), "")
        oDoc.AppendChild(oRoot)

        TraceResponseHeader(oRoot)
        XMLUtil.SaveAttribute(oRoot, "ThrottleTimeInterval", ThrottleTimeInterval)
        XMLUtil.SaveAttribute(oRoot, "ThrottleNoMsgs", ThrottleNoMsgs)
        XMLUtil.SaveAttribute(oRoot, "ThrottleDisconnectLimit", ThrottleDisconnectLimit)
        XMLUtil.SaveAttribute(oRoot, "HeartBtInt", HeartBtInt)
        XMLUtil.SaveAttribute(oRoot, "SessionInstanceID", SessionInstanceID)
        XMLUtil.SaveAttribute(oRoot, "TradSesMode", TradSesMode)
        XMLUtil.SaveAttribute(oRoot, "DefaultCstmApplVerID", DefaultCstmApplVerID)
        XMLUtil.SaveAttribute(oRoot, "DefaultCstmApplVerSubID", DefaultCstmApplVerSubID)
        XMLUtil.SaveAttribute(oRoot, "MarketID", MarketID)

        Return oRoot.OuterXml
    End Function

    ''' <summary>
    ''' Overrides the base property with True for this reply.
    ''' </summary>
    Public Overrides ReadOnly Property UsesMsgSeqNum() As Boolean
        Get
            Return True
        End Get
    End Property

End Class

''' <remarks>Direction Client -> Server</remarks>
<CLSCompliant(False)>
Public Class MsgEurexETISessionLogout
    Inherits MsgEurexETIBase

    Public Sub New()
        MyBase.New(MessageType.EurexETISessionLogout, MessageCategory.Misc)
        ' NO other code here, not even Init, do all of that in the InitMessage() function
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.EurexETISessionLogout, MessageCategory.Misc, piMessageVersion, _
               pbData)
    End Sub

    ''' <summary>
    ''' The logout carries no body fields, so only the base reset is needed.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim liMessageVersion As Short = Me.MessageVersion

        Dim ms As MemoryStream = New MemoryStream
        Dim bw As BinaryWriter = New BinaryWriter(ms, System.Text.Encoding.UTF8)

        ' The body is empty: every listed version writes just the request header.
        Select Case liMessageVersion
            Case 1
                WriteRequestHeader(bw)

            Case 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100
                WriteRequestHeader(bw)

        End Select

        Return ms.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim liMessageVersion As Short = Me.MessageVersion

        Dim ms As MemoryStream = New MemoryStream(pbData)
        Dim br As BinaryReader = New BinaryReader(ms, System.Text.Encoding.UTF8)

        ' Only the request header is read. Any bytes after it are ignored.
        Select Case liMessageVersion
            Case 1
                ReadRequestHeader(br)

            Case 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100
                ReadRequestHeader(br)

        End Select
    End Sub

    ''' <summary>
    ''' The trace element carries only the header attributes.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim oDoc As System.Xml.XmlDocument = new System.Xml.XmlDocument()
        Dim oRoot As System.Xml.XmlNode = oDoc.CreateNode(System.Xml.XmlNodeType.Element, MessageType.ToString(), "")
        oDoc.AppendChild(oRoot)

        TraceRequestHeader(oRoot)

        Return oRoot.OuterXml
    End Function

    ''' <summary>
    ''' Overrides the base property with True for this message type.
    ''' </summary>
    Public Overrides ReadOnly Property UsesMsgSeqNum() As Boolean
        Get
            Return True
        End Get
    End Property

End Class

''' <remarks>Direction Server -> Client</remarks>
<CLSCompliant(False)>
Public Class MsgEurexETISessionLogoutNotification
    Inherits MsgEurexETIBase

    ''' <summary>
    ''' Free text of the notice. It is Nothing after a read whose length counter was zero or absent.
    ''' </summary>
    Public VarText As String

    Public Sub New()
        MyBase.New(MessageType.EurexETISessionLogoutNotification, MessageCategory.Misc)
        ' NO other code here, not even Init, do all of that in the InitMessage() function
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.EurexETISessionLogoutNotification, MessageCategory.Misc, piMessageVersion, _
               pbData)
    End Sub

    ''' <summary>
    ''' Clears VarText so a build from a fresh instance writes a zero counter and no text.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
        VarText = Nothing
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim liMessageVersion As Short = Me.MessageVersion

        Dim ms As MemoryStream = New MemoryStream
        Dim bw As BinaryWriter = New BinaryWriter(ms, System.Text.Encoding.UTF8)

        Select Case liMessageVersion
            Case 1
                ' Uses the notification header, not the request or response header of the other
                ' classes here.
                WriteNotifHeader(bw)

                ' Starts at 0 so that a Nothing VarText produces a zero counter and a zero-width
                ' text field.
                Dim luMessageLength As UInt16 = 0
                If Not (VarText Is Nothing) Then
                    luMessageLength = Convert.ToUInt16(VarText.Length)
                    ' Rounds the character count up to the next multiple of 8. For 13 characters,
                    ' 13 Mod 8 is 5 and (8-5) Mod 8 is 3, giving 16. For 16 characters the outer
                    ' Mod turns 8 into 0, so 16 stays.
                    luMessageLength += Convert.ToUInt16((8 - luMessageLength Mod 8) Mod 8)
                    ' Caps the width at 2000, itself a multiple of 8. For example, 2001 characters
                    ' round to 2008 and are clamped to 2000. A length near or above 65535
                    ' overflows the UInt16 arithmetic and throws before the cap is reached.
                    luMessageLength = Math.Min(luMessageLength, Convert.ToUInt16(2000))
                End If

                ' The length counter and a 6-byte pad precede the text, and the parser reads the
                ' counter back to size the string it extracts.
                ETIWriteCounter16(bw, luMessageLength)
                ETIWritePad(bw, 6)
                ' The field width is the padded length, not VarText.Length, so the receiver reads
                ' exactly what the counter announces.
                ETIWriteString(bw, VarText, luMessageLength)

            Case 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100
                ' Identical to the version 1 branch, including the rounding to 8 and the 2000 cap.
                WriteNotifHeader(bw)

                Dim luMessageLength As UInt16 = 0
                If Not (VarText Is Nothing) Then
                    luMessageLength = Convert.ToUInt16(VarText.Length)
                    luMessageLength += Convert.ToUInt16((8 - luMessageLength Mod 8) Mod 8)
                    luMessageLength = Math.Min(luMessageLength, Convert.ToUInt16(2000))
                End If

                ETIWriteCounter16(bw, luMessageLength)
                ETIWritePad(bw, 6)
                ETIWriteString(bw, VarText, luMessageLength)

        End Select

        Return ms.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim liMessageVersion As Short = Me.MessageVersion

        Dim ms As MemoryStream = New MemoryStream(pbData)
        Dim br As BinaryReader = New BinaryReader(ms, System.Text.Encoding.UTF8)

        Select Case liMessageVersion
            Case 1
                ReadNotifHeader(br)

                ' The counter is nullable. If it is Nothing, lnLength > 0 evaluates to Nothing,
                ' which If treats as False, so VarText becomes Nothing.
                Dim lnLength As UInt16? = ETIReadCounter16(br)
                ETIReadPad(br, 6)

                If lnLength > 0 Then
                    ' Reads the full counter width. For messages built by this class, that width
                    ' is the text length rounded up to a multiple of 8.
                    VarText = ETIReadString(br, Convert.ToInt32(lnLength))
                Else
                    ' A zero counter gives Nothing rather than an empty string, matching what a
                    ' build from a Nothing VarText sends.
                    VarText = Nothing
                End If

            Case 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100
                ReadNotifHeader(br)

                Dim lnLength As UInt16? = ETIReadCounter16(br)
                ETIReadPad(br, 6)

                If lnLength > 0 Then
                    VarText = ETIReadString(br, Convert.ToInt32(lnLength))
                Else
                    VarText = Nothing
                End If

        End Select
    End Sub

    ''' <summary>
    ''' Traces with TraceNotifHeader. This is the only class here without a UsesMsgSeqNum override,
    ''' so it keeps the base answer.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim oDoc As System.Xml.XmlDocument = new System.Xml.XmlDocument()
        Dim oRoot As System.Xml.XmlNode = oDoc.CreateNode(System.Xml.XmlNodeType.Element, MessageType.ToString(), "")
        oDoc.AppendChild(oRoot)

        TraceNotifHeader(oRoot)
        XMLUtil.SaveAttribute(oRoot, "VarText", VarText)

        Return oRoot.OuterXml
    End Function

End Class

''' <summary>
''' Logout message response
''' </summary>
''' <remarks>Direction Server -> Client</remarks>
<CLSCompliant(False)>
Public Class MsgEurexETISessionLogoutResponse
    Inherits MsgEurexETIBase

    Public Sub New()
        MyBase.New(MessageType.EurexETISessionLogoutResponse, MessageCategory.Misc)
        ' NO other code here, not even Init, do all of that in the InitMessage() function
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.EurexETISessionLogoutResponse, MessageCategory.Misc, piMessageVersion, _
               pbData)
    End Sub

    ''' <summary>
    ''' There are no body fields to clear.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim liMessageVersion As Short = Me.MessageVersion

        Dim ms As MemoryStream = New MemoryStream
        Dim bw As BinaryWriter = New BinaryWriter(ms, System.Text.Encoding.UTF8)

        ' Response header only: no listed version adds body bytes.
        Select Case liMessageVersion
            Case 1
                WriteResponseHeader(bw)

            Case 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100
                WriteResponseHeader(bw)

        End Select

        Return ms.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim liMessageVersion As Short = Me.MessageVersion

        Dim ms As MemoryStream = New MemoryStream(pbData)
        Dim br As BinaryReader = New BinaryReader(ms, System.Text.Encoding.UTF8)

        ' Reads only the response header, as BuildMessageBytes writes it.
        Select Case liMessageVersion
            Case 1
                ReadResponseHeader(br)

            Case 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100
                ReadResponseHeader(br)

        End Select
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oDoc As System.Xml.XmlDocument = new System.Xml.XmlDocument()
        Dim oRoot As System.Xml.XmlNode = oDoc.CreateNode(System.Xml.XmlNodeType.Element, MessageType.ToString(), "")
        oDoc.AppendChild(oRoot)

        TraceResponseHeader(oRoot)

        Return oRoot.OuterXml
    End Function

    ''' <summary>
    ''' Overrides the base property with True for this reply.
    ''' </summary>
    Public Overrides ReadOnly Property UsesMsgSeqNum() As Boolean
        Get
            Return True
        End Get
    End Property

End Class

''' <remarks>Direction Client -> Server</remarks>
<CLSCompliant(False)>
Public Class MsgEurexETISubscribe
    Inherits MsgEurexETIBase

    ''' <summary>
    ''' The two fields are the whole request body, and InitMessageData clears both to Nothing.
    ''' </summary>
    Public SubscriptionScope As UInt32?
    Public RefApplID As Byte?

    Public Sub New()
        MyBase.New(MessageType.EurexETISubscribe, MessageCategory.Misc)
        ' NO other code here, not even Init, do all of that in the InitMessage() function
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.EurexETISubscribe, MessageCategory.Misc, piMessageVersion, _
               pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
        SubscriptionScope = Nothing
        RefApplID = Nothing
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim liMessageVersion As Short = Me.MessageVersion

        Dim ms As MemoryStream = New MemoryStream
        Dim bw As BinaryWriter = New BinaryWriter(ms, System.Text.Encoding.UTF8)

        ' Both branches emit the same 8-byte body after the request header.
        Select Case liMessageVersion
            Case 1
                WriteRequestHeader(bw)

                ' A 4-byte scope, a 1-byte RefApplID and 3 pad bytes make the body exactly 8
                ' bytes.
                ETIWriteUInt32(bw, SubscriptionScope)
                ETIWriteUInt8(bw, RefApplID)
                ETIWritePad(bw, 3)

            Case 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100
                WriteRequestHeader(bw)

                ETIWriteUInt32(bw, SubscriptionScope)
                ETIWriteUInt8(bw, RefApplID)
                ETIWritePad(bw, 3)

        End Select

        Return ms.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim liMessageVersion As Short = Me.MessageVersion

        Dim ms As MemoryStream = New MemoryStream(pbData)
        Dim br As BinaryReader = New BinaryReader(ms, System.Text.Encoding.UTF8)

        Select Case liMessageVersion
            Case 1
                ReadRequestHeader(br)

                ' Read in the same order and widths as written, and the pad read completes the 8
                ' bytes.
                SubscriptionScope = ETIReadUInt32(br)
                RefApplID = ETIReadUInt8(br)
                ETIReadPad(br, 3)

            Case 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100
                ReadRequestHeader(br)

                SubscriptionScope = ETIReadUInt32(br)
                RefApplID = ETIReadUInt8(br)
                ETIReadPad(br, 3)

        End Select
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oDoc As System.Xml.XmlDocument = new System.Xml.XmlDocument()
        Dim oRoot As System.Xml.XmlNode = oDoc.CreateNode(System.Xml.XmlNodeType.Element, MessageType.ToString(), "")
        oDoc.AppendChild(oRoot)

        TraceRequestHeader(oRoot)
        ' One attribute per body field follows the request header attributes.
        XMLUtil.SaveAttribute(oRoot, "SubscriptionScope", SubscriptionScope)
        XMLUtil.SaveAttribute(oRoot, "RefApplID", RefApplID)

        Return oRoot.OuterXml
    End Function

    Public Overrides ReadOnly Property UsesMsgSeqNum() As Boolean
        Get
            Return True
        End Get
    End Property

End Class

''' <remarks>Direction Server -> Client</remarks>
<CLSCompliant(False)>
Public Class MsgEurexETISubscribeResponse
    Inherits MsgEurexETIBase

    Public Sub New()
        MyBase.New(MessageType.EurexETISubscribeResponse, MessageCategory.Misc)
        ' NO other code here, not even Init, do all of that in the InitMessage() function
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.EurexETISubscribeResponse, MessageCategory.Misc, piMessageVersion, _
               pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim liMessageVersion As Short = Me.MessageVersion

        Dim ms As MemoryStream = New MemoryStream
        Dim bw As BinaryWriter = New BinaryWriter(ms, System.Text.Encoding.UTF8)

        ' The reply body holds only ApplSubID and padding, in every listed version.
        Select Case liMessageVersion
            Case 1
                WriteResponseHeader(bw)

                ' ApplSubID fills 4 bytes and a 4-byte pad rounds the body to 8. The same value is
                ' read back in ParseMessageBytes and traced in BuildMessageXML.
                ETIWriteUInt32(bw, ApplSubID)
                ETIWritePad(bw, 4)

            Case 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100
                WriteResponseHeader(bw)

                ETIWriteUInt32(bw, ApplSubID)
                ETIWritePad(bw, 4)

        End Select

        Return ms.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim liMessageVersion As Short = Me.MessageVersion

        Dim ms As MemoryStream = New MemoryStream(pbData)
        Dim br As BinaryReader = New BinaryReader(ms, System.Text.Encoding.UTF8)

        Select Case liMessageVersion
            Case 1
                ReadResponseHeader(br)

                ' Mirrors the writer: 4 bytes of ApplSubID, then the 4 pad bytes are consumed.
                ApplSubID = ETIReadUInt32(br)
                ETIReadPad(br, 4)

            Case 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100
                ReadResponseHeader(br)

                ApplSubID = ETIReadUInt32(br)
                ETIReadPad(br, 4)

        End Select
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oDoc As System.Xml.XmlDocument = new System.Xml.XmlDocument()
        Dim oRoot As System.Xml.XmlNode = oDoc.CreateNode(System.Xml.XmlNodeType.Element, MessageType.ToString(), "")
        oDoc.AppendChild(oRoot)

        TraceResponseHeader(oRoot)
        ' The single body value follows the response header attributes.
        XMLUtil.SaveAttribute(oRoot, "ApplSubID", ApplSubID)

        Return oRoot.OuterXml
    End Function

    Public Overrides ReadOnly Property UsesMsgSeqNum() As Boolean
        Get
            ' Overrides the base property with True for this reply.
            Return True
        End Get
    End Property

End Class
