' Carries a client request to create a UDS. It holds identity and routing fields (account, user,
' executing group and login, exchange login and location, session), a set of order-attribute enums
' and strings, and a nested MsgMarketDetails message describing the market. The message is at
' version 6: BuildMessageBytes writes the full version-6 layout, while ParseMessageBytes reads the
' fixed leading fields and then one block per later version, filling defaults for most blocks the
' sender's version lacked. The nested details travel as their own type, version and byte payload,
' and on parse they are rebuilt through GetMessageFromMessageType.
Option Explicit On
Option Strict On

''' <summary>
''' Client (Application) to API - Request to create a UDS
''' </summary>
Public Class MsgCreateUDS
    Inherits Message

#Region "constants"
    Private Const mciMessageVersion As Short = 6
#End Region

#Region " Declarations "
    Public RequestID As String
    Public AccountID As String
    Public UserID As String
    Public ExecutingGroupID As String
    Public ExecutingLoginID As String
    Public ExchangeLoginID As String
    Public ExchangeLocation As String
    Public SMPID As String
    Public CustomerReference As String
    Public AvgPriceIndicator As AvgPriceIndicatorType
    Public AvgPriceGroupID As String
    Public AccountCode As AccountCode
    Public ClearingTradePriceType As ClearingTradePriceType
    Public CustOrderHandlingInst As CustOrderHandlingInstType
    Public CTI As CTI
    Public Origin As Origin
    Public AccountNumber As String
    ''' <summary>
    ''' PrimaryUser and AppType are not set in InitMessageData, so they start at their enum's 0
    ''' value.
    ''' </summary>
    Public PrimaryUser As PrimaryUserType
    Public AppType As ApplicationType
    Public SessionID As String
    ''' <summary>
    ''' Details must not be Nothing when building bytes or XML, because both read from it without a
    ''' check. InitMessageData supplies an empty instance.
    ''' </summary>
    Public Details As MsgMarketDetails
    ''' <summary>
    ''' RoutingOrder is not set by InitMessageData, so it starts at False until it is assigned or
    ''' parsed.
    ''' </summary>
    Public RoutingOrder As Boolean
#End Region

#Region " Constructors "

    Public Sub New()
        MyBase.New(T4.Messages.MessageType.CreateUDS, T4.Messages.MessageCategory.Order, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(T4.Messages.MessageType.CreateUDS, T4.Messages.MessageCategory.Order, piMessageVersion, mciMessageVersion, pbData)
    End Sub

#End Region

#Region " Property Data Storage "

    Protected Overrides Sub InitMessageData()

        RequestID = System.Guid.NewGuid().ToString().ToUpper
        AccountID = ""
        UserID = ""
        ExecutingGroupID = ""
        ExecutingLoginID = ""
        ExchangeLoginID = ""
        ExchangeLocation = ""
        SessionID = ""
        SMPID = ""
        CustomerReference = ""
        AvgPriceIndicator = CType(0, AvgPriceIndicatorType)
        AvgPriceGroupID = ""
        AccountCode = CType(0, AccountCode)
        ClearingTradePriceType = CType(0, ClearingTradePriceType)
        CustOrderHandlingInst = CType(0, CustOrderHandlingInstType)
        Details = New MsgMarketDetails
        AccountNumber = String.Empty
        ' CTI starts at -1 rather than 0, the same value ParseMessageBytes uses for payloads older
        ' than version 5.
        CTI = CType(-1, CTI)
        Origin = CType(0, Origin)

    End Sub

#End Region

#Region " Message Data Handling "

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim oMS As New System.IO.MemoryStream
        Dim oWriter As New System.IO.BinaryWriter(oMS, System.Text.Encoding.UTF8)

        WriteShortString(oWriter, RequestID)
        WriteShortString(oWriter, AccountID)
        WriteShortString(oWriter, UserID)
        WriteShortString(oWriter, ExecutingGroupID)
        WriteShortString(oWriter, ExecutingLoginID)

        ' Market details
        oWriter.Write(CType(Details.MessageType, Short))
        ' The nested message goes out as a 2-byte type, its version, a 4-byte length and then the
        ' raw bytes. ParseMessageBytes reads the version as Int16, so the version written here
        ' must take two bytes.
        oWriter.Write(Details.MessageVersion)
        oWriter.Write(Details.Bytes.Length)
        oWriter.Write(Details.Bytes)
        ' From here on, the order of writes must mirror the version blocks in ParseMessageBytes,
        ' because a reader at a lower version stops after its last block and leaves the later
        ' bytes unread.
        WriteShortString(oWriter, ExchangeLoginID)
        WriteShortString(oWriter, ExchangeLocation)
        WriteInt(oWriter, PrimaryUser, IntSize.Byte)
        WriteInt(oWriter, AppType, IntSize.Byte)
        WriteShortString(oWriter, SessionID)
        WriteShortString(oWriter, SMPID)
        WriteShortString(oWriter, CustomerReference)
        Write7BitInt(oWriter, AvgPriceIndicator)
        WriteShortString(oWriter, AvgPriceGroupID)
        WriteInt(oWriter, CType(AccountCode, Int32), IntSize.Byte)
        Write7BitInt(oWriter, ClearingTradePriceType)
        Write7BitInt(oWriter, CustOrderHandlingInst)
        WriteShortString(oWriter, AccountNumber)
        Write7BitInt(oWriter, CType(CTI, Int32))
        Write7BitInt(oWriter, CType(Origin, Int32))
        WriteBoolean(oWriter, RoutingOrder)

        Return oMS.ToArray

    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        ' This function should be called from the message constructor

        Dim oMS As New System.IO.MemoryStream(pbData)
        Dim oReader As New System.IO.BinaryReader(oMS, System.Text.Encoding.UTF8)
        Dim eMsgType As Short
        Dim iMsgVersion As Short
        Dim iDataSize As Integer
        Dim bData() As Byte

        RequestID = ReadShortString(oReader).ToUpper
        AccountID = ReadShortString(oReader)
        UserID = ReadShortString(oReader)
        ExecutingGroupID = ReadShortString(oReader)
        ExecutingLoginID = ReadShortString(oReader)

        ' Market details
        eMsgType = oReader.ReadInt16
        iMsgVersion = oReader.ReadInt16
        ' The length prefix tells ReadBytes how many bytes belong to the nested message. If fewer
        ' remain, ReadBytes returns a shorter array rather than failing.
        iDataSize = oReader.ReadInt32
        bData = oReader.ReadBytes(iDataSize)

        ' CType to MsgMarketDetails throws InvalidCastException if the type code yields any other
        ' message class.
        Details = CType(GetMessageFromMessageType(eMsgType, iMsgVersion, bData), MsgMarketDetails)

        ' Each block below reads only when the payload's version is high enough. For example, a
        ' version-3 payload reads up to CustOrderHandlingInst, and then AccountNumber becomes
        ' empty, CTI -1, Origin 0 and RoutingOrder False.
        If MessageVersion > 1 Then
            ' When MessageVersion is 1 this block is skipped and has no Else, so these five fields
            ' keep the values they had before parsing.
            ExchangeLoginID = ReadShortString(oReader)
            ExchangeLocation = ReadShortString(oReader)
            PrimaryUser = CType(ReadInt(oReader, IntSize.Byte), PrimaryUserType)
            AppType = CType(ReadInt(oReader, IntSize.Byte), ApplicationType)
            ' SessionID is upper-cased on read, like RequestID.
            SessionID = UCase(ReadShortString(oReader))
        End If

        If MessageVersion > 2 Then
            SMPID = ReadShortString(oReader)
            CustomerReference = ReadShortString(oReader)
            AvgPriceIndicator = CType(Read7BitInt(oReader), AvgPriceIndicatorType)
            AvgPriceGroupID = ReadShortString(oReader)
            AccountCode = CType(ReadInt(oReader, IntSize.Byte), AccountCode)
            ClearingTradePriceType = CType(Read7BitInt(oReader), ClearingTradePriceType)
            CustOrderHandlingInst = CType(Read7BitInt(oReader), CustOrderHandlingInstType)
        Else
            SMPID = ""
            CustomerReference = ""
            AvgPriceIndicator = CType(0, AvgPriceIndicatorType)
            AvgPriceGroupID = ""
            AccountCode = CType(0, AccountCode)
            ClearingTradePriceType = CType(0, ClearingTradePriceType)
            CustOrderHandlingInst = CType(0, CustOrderHandlingInstType)
        End If

        If MessageVersion > 3 Then
            AccountNumber = ReadShortString(oReader)
        Else
            AccountNumber = String.Empty
        End If

        If MessageVersion > 4 Then
            CTI = CType(Read7BitInt(oReader), CTI)
            Origin = CType(Read7BitInt(oReader), Origin)
        Else
            CTI = CType(-1, CTI)
            Origin = CType(0, Origin)
        End If

        If MessageVersion > 5 Then
            RoutingOrder = ReadBoolean(oReader)
        Else
            RoutingOrder = False
        End If

    End Sub

    Protected Overrides Function BuildMessageXML() As String

        Dim oDoc As New System.Xml.XmlDocument
        Dim oNode As System.Xml.XmlNode

        oNode = oDoc.CreateNode(System.Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        oDoc.AppendChild(oNode)

        ' Enums are written in two ways: PrimaryUser, AppType and AccountCode as member names, the
        ' other enums as Int32 numbers.
        XMLUtil.SaveAttribute(oNode, "RoutingOrder", RoutingOrder)
        XMLUtil.SaveAttribute(oNode, "RequestID", RequestID)
        XMLUtil.SaveAttribute(oNode, "AccountID", AccountID)
        XMLUtil.SaveAttribute(oNode, "UserID", UserID)
        XMLUtil.SaveAttribute(oNode, "ExecutingGroupID", ExecutingGroupID)
        XMLUtil.SaveAttribute(oNode, "ExecutingLoginID", ExecutingLoginID)
        XMLUtil.SaveAttribute(oNode, "ExchangeLocation", ExchangeLocation)
        XMLUtil.SaveAttribute(oNode, "ExchangeLoginID", ExchangeLoginID)
        XMLUtil.SaveAttribute(oNode, "PrimaryUser", PrimaryUser.ToString)
        XMLUtil.SaveAttribute(oNode, "AppType", AppType.ToString)
        XMLUtil.SaveAttribute(oNode, "SessionID", SessionID)
        XMLUtil.SaveAttribute(oNode, "SMPID", SMPID)
        XMLUtil.SaveAttribute(oNode, "CustomerReference", CustomerReference)
        XMLUtil.SaveAttribute(oNode, "AvgPriceIndicator", CType(AvgPriceIndicator, Int32))
        XMLUtil.SaveAttribute(oNode, "AvgPriceGroupID", AvgPriceGroupID)
        XMLUtil.SaveAttribute(oNode, "AccountCode", AccountCode.ToString)
        XMLUtil.SaveAttribute(oNode, "ClearingTradePriceType", CType(ClearingTradePriceType, Int32))
        XMLUtil.SaveAttribute(oNode, "CustOrderHandlingInst", CType(CustOrderHandlingInst, Int32))
        XMLUtil.SaveAttribute(oNode, "AccountNumber", AccountNumber)
        XMLUtil.SaveAttribute(oNode, "CTI", CType(CTI, Int32))
        XMLUtil.SaveAttribute(oNode, "Origin", CType(Origin, Int32))

        ' Setting InnerXml replaces only the element's children, so the attributes saved above
        ' remain and the details XML nests inside.
        oNode.InnerXml = Details.ToXML

        Return oNode.OuterXml

    End Function

#End Region

End Class
