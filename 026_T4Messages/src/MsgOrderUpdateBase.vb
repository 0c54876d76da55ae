''' <summary>
''' Holds the header fields shared by order-update messages and the byte layouts they are written
''' in. MsgOrderUpdateBase has three encodings. One is an instance pair using full BinaryWriter
''' strings and Int32 enums; another is a shared pair using short strings and one-byte enums; the
''' third is a shared pair carrying only the exchange tags as strings. The first two send those tags
''' as Int64, so only numeric tags survive them. MsgOrderUpdateBaseD keeps the same fields with one
''' layout that sends tags as strings and times through Write7BitDatetime. It can copy its fields
''' from a MsgOrderUpdateBase. Each Build method must match its Parse counterpart field for field.
''' </summary>
<Obsolete("Not needed when all clients are running 4.7.14")>
Public MustInherit Class MsgOrderUpdateBase
    Inherits Message

    Public UniqueID As String
    Public AccountID As String
    Public MarketID As String
    Public Time As DateTime
    Public ExchangeTime As DateTime
    Public Change As OrderChange
    Public Status As OrderStatus
    Public StatusDetail As String
    Public ResponsePending As ResponsePending
    Public FirstExchangeTag As String
    Public LastExchangeTag As String
    Public ExchangeSvr As String
    Public AccountSvr As String
    Public UserSvr As String

    ''' <summary>
    ''' Creates an order-category message of the given type and version. Its strings stay Nothing
    ''' until BaseInitMessageData sets them.
    ''' </summary>
    Protected Sub New(penType As MessageType, piMessageVersion As Short)
        MyBase.New(penType, MessageCategory.Order, piMessageVersion)
    End Sub

    ''' <summary>
    ''' Passes the read version, the latest version and the bytes to Message, with the category
    ''' fixed to Order.
    ''' </summary>
    Protected Sub New(penType As MessageType, piReadMessageVersion As Short, piLatestMessageVersion As Short, pbData() As Byte)
        MyBase.New(penType, MessageCategory.Order, piReadMessageVersion, piLatestMessageVersion, pbData, True, False)
    End Sub

    ''' <summary>
    ''' Only the strings are reset to empty. Time, ExchangeTime and the enum fields are not touched.
    ''' </summary>
    Protected Sub BaseInitMessageData()
        UniqueID = ""
        AccountID = ""
        MarketID = ""
        StatusDetail = ""
        ExchangeSvr = ""
        AccountSvr = ""
        UserSvr = ""
        FirstExchangeTag = ""
        LastExchangeTag = ""
    End Sub

    Protected Sub BaseBuildMessageBytes(poWriter As IO.BinaryWriter)
        ' A leading Int32 zero that BaseParseMessageBytes reads and discards; both sides must keep
        ' it to stay aligned.
        poWriter.Write(CInt(0))

        poWriter.Write(IfNull(UniqueID, ""))
        poWriter.Write(IfNull(AccountID, ""))
        poWriter.Write(IfNull(MarketID, ""))
        poWriter.Write(Time.Ticks)
        poWriter.Write(ExchangeTime.Ticks)
        poWriter.Write(CInt(Change))
        poWriter.Write(CInt(Status))
        poWriter.Write(IfNull(StatusDetail, ""))
        poWriter.Write(CInt(ResponsePending))
        ' Tags that do not parse as a whole number go out as 0. "12345" is sent as 12345, while ""
        ' or "A7" fail TryParse, which leaves 0.
        Dim llValue As Long = 0I
        Long.TryParse(FirstExchangeTag, llValue)
        poWriter.Write(llValue)
        llValue = 0
        Long.TryParse(LastExchangeTag, llValue)
        poWriter.Write(llValue)
        poWriter.Write(IfNull(ExchangeSvr, ""))
        poWriter.Write(IfNull(AccountSvr, ""))
        poWriter.Write(IfNull(UserSvr, ""))

    End Sub

    ''' <summary>
    ''' Reads the fields back in BaseBuildMessageBytes order. UniqueID and AccountID are
    ''' upper-cased, and tags come back as Int64 text, so a tag sent as 0 returns as "0" rather than
    ''' the original string.
    ''' </summary>
    Protected Sub BaseParseMessageBytes(poReader As IO.BinaryReader)

        poReader.ReadInt32()

        UniqueID = UCase(poReader.ReadString)
        AccountID = UCase(poReader.ReadString)
        MarketID = poReader.ReadString
        ' New DateTime(ticks) yields DateTimeKind.Unspecified, so the Kind of the sent value is
        ' not kept.
        Time = New DateTime(poReader.ReadInt64)
        ExchangeTime = New DateTime(poReader.ReadInt64)
        Change = poReader.ReadInt32
        Status = poReader.ReadInt32
        StatusDetail = poReader.ReadString
        ResponsePending = poReader.ReadInt32
        FirstExchangeTag = poReader.ReadInt64.ToString
        LastExchangeTag = poReader.ReadInt64.ToString
        ExchangeSvr = poReader.ReadString
        AccountSvr = poReader.ReadString
        UserSvr = poReader.ReadString

    End Sub

    ''' <summary>
    ''' Shared, and it takes the message as poMsg, so another message such as MsgOrderUpdate2 can
    ''' write a wrapped update's base fields into its own writer. The field order matches
    ''' BaseBuildMessageBytes, but the marker and enums are one byte each and strings are short
    ''' strings.
    ''' </summary>
    Friend Shared Sub BaseBuildMessageBytes2(poWriter As IO.BinaryWriter, poMsg As MsgOrderUpdateBase)
        WriteInt(poWriter, CInt(0), IntSize.Byte)

        WriteShortString(poWriter, poMsg.UniqueID)
        WriteShortString(poWriter, poMsg.AccountID)
        WriteShortString(poWriter, poMsg.MarketID)
        poWriter.Write(poMsg.Time.Ticks)
        poWriter.Write(poMsg.ExchangeTime.Ticks)
        WriteInt(poWriter, CInt(poMsg.Change), IntSize.Byte)
        WriteInt(poWriter, CInt(poMsg.Status), IntSize.Byte)
        WriteShortString(poWriter, poMsg.StatusDetail)
        WriteInt(poWriter, CInt(poMsg.ResponsePending), IntSize.Byte)
        Dim llValue As Long = 0I
        ' Same Int64 conversion as the instance layout, so non-numeric tags are sent as 0.
        Long.TryParse(poMsg.FirstExchangeTag, llValue)
        poWriter.Write(llValue)
        llValue = 0
        Long.TryParse(poMsg.LastExchangeTag, llValue)
        poWriter.Write(llValue)
        WriteShortString(poWriter, poMsg.ExchangeSvr)
        WriteShortString(poWriter, poMsg.AccountSvr)
        WriteShortString(poWriter, poMsg.UserSvr)

    End Sub

    Friend Shared Sub BaseParseMessageBytes2(poReader As IO.BinaryReader, poMsg As MsgOrderUpdateBase)

        ' Consumes the one-byte marker written first by BaseBuildMessageBytes2.
        ReadInt(poReader, IntSize.Byte)

        poMsg.UniqueID = UCase(ReadShortString(poReader))
        poMsg.AccountID = UCase(ReadShortString(poReader))
        poMsg.MarketID = ReadShortString(poReader)
        poMsg.Time = New DateTime(poReader.ReadInt64)
        poMsg.ExchangeTime = New DateTime(poReader.ReadInt64)
        poMsg.Change = ReadInt(poReader, IntSize.Byte)
        poMsg.Status = ReadInt(poReader, IntSize.Byte)
        poMsg.StatusDetail = ReadShortString(poReader)
        poMsg.ResponsePending = ReadInt(poReader, IntSize.Byte)
        poMsg.FirstExchangeTag = poReader.ReadInt64.ToString
        poMsg.LastExchangeTag = poReader.ReadInt64.ToString
        poMsg.ExchangeSvr = ReadShortString(poReader)
        poMsg.AccountSvr = ReadShortString(poReader)
        poMsg.UserSvr = ReadShortString(poReader)

    End Sub

    ''' <summary>
    ''' Sends the tags unchanged as short strings. MsgOrderUpdate2 writes this block after MaxVolume
    ''' to carry tags that the Int64 form loses.
    ''' </summary>
    Friend Shared Sub BaseBuildMessageBytes3(poWriter As IO.BinaryWriter, poMsg As MsgOrderUpdateBase)
        WriteShortString(poWriter, poMsg.FirstExchangeTag)
        WriteShortString(poWriter, poMsg.LastExchangeTag)
    End Sub

    ''' <summary>
    ''' Overwrites the numeric text left by BaseParseMessageBytes2, so it must run after that call,
    ''' as MsgOrderUpdate2 does from version 9.
    ''' </summary>
    Friend Shared Sub BaseParseMessageBytes3(poReader As IO.BinaryReader, poMsg As MsgOrderUpdateBase)

        poMsg.FirstExchangeTag = ReadShortString(poReader)
        poMsg.LastExchangeTag = ReadShortString(poReader)

    End Sub

    ''' <summary>
    ''' Enums are saved by name through ToString, and times through DateTime.ToString, which uses
    ''' the current culture's format. MsgOrderUpdateBaseD saves enums as integers instead.
    ''' </summary>
    Protected Sub BaseToXML(poNode As Xml.XmlNode)

        SaveAttribute(poNode, "UniqueID", UniqueID)
        SaveAttribute(poNode, "AccountID", AccountID)
        SaveAttribute(poNode, "MarketID", MarketID)
        SaveAttribute(poNode, "Time", Time.ToString)
        SaveAttribute(poNode, "ExchangeTime", ExchangeTime.ToString)
        SaveAttribute(poNode, "Change", Change.ToString)
        SaveAttribute(poNode, "Status", Status.ToString)
        SaveAttribute(poNode, "StatusDetail", StatusDetail)
        SaveAttribute(poNode, "ResponsePending", ResponsePending.ToString)
        SaveAttribute(poNode, "FirstExchangeTag", FirstExchangeTag)
        SaveAttribute(poNode, "LastExchangeTag", LastExchangeTag)
        SaveAttribute(poNode, "ExchangeSvr", ExchangeSvr)
        SaveAttribute(poNode, "AccountSvr", AccountSvr)
        SaveAttribute(poNode, "UserSvr", UserSvr)

    End Sub


End Class

''' <summary>
''' Not marked Obsolete, unlike MsgOrderUpdateBase; only its CopyFrom depends on the obsolete class.
''' </summary>
Public MustInherit Class MsgOrderUpdateBaseD
    Inherits Message

    Public UniqueID As String
    Public AccountID As String
    Public MarketID As String
    Public Time As DateTime
    Public ExchangeTime As DateTime
    Public Change As OrderChange
    Public Status As OrderStatus
    Public StatusDetail As String
    Public ResponsePending As ResponsePending
    Public FirstExchangeTag As String
    Public LastExchangeTag As String
    Public ExchangeSvr As String
    Public AccountSvr As String
    Public UserSvr As String

    Protected Sub New(penType As MessageType, piMessageVersion As Short)
        MyBase.New(penType, MessageCategory.Order, piMessageVersion)
    End Sub

    Protected Sub New(penType As MessageType, piReadMessageVersion As Short, piLatestMessageVersion As Short, pbData() As Byte)
        MyBase.New(penType, MessageCategory.Order, piReadMessageVersion, piLatestMessageVersion, pbData, True, False)
    End Sub

    ''' <summary>
    ''' TagDataCopyFrom runs first, then each of the fourteen header fields is assigned from
    ''' poMessage.
    ''' </summary>
    <Obsolete("Not needed when all clients are running 4.7.14")>
    Protected Sub CopyFrom(poMessage As MsgOrderUpdateBase)

        TagDataCopyFrom(poMessage)

        UniqueID = poMessage.UniqueID
        AccountID = poMessage.AccountID
        MarketID = poMessage.MarketID
        Time = poMessage.Time
        ExchangeTime = poMessage.ExchangeTime
        Change = poMessage.Change
        Status = poMessage.Status
        StatusDetail = poMessage.StatusDetail
        ResponsePending = poMessage.ResponsePending
        FirstExchangeTag = poMessage.FirstExchangeTag
        LastExchangeTag = poMessage.LastExchangeTag
        ExchangeSvr = poMessage.ExchangeSvr
        AccountSvr = poMessage.AccountSvr
        UserSvr = poMessage.UserSvr

    End Sub

    ''' <summary>
    ''' As in MsgOrderUpdateBase, only the strings are reset to empty.
    ''' </summary>
    Protected Sub BaseInitMessageData()
        UniqueID = ""
        AccountID = ""
        MarketID = ""
        StatusDetail = ""
        ExchangeSvr = ""
        AccountSvr = ""
        UserSvr = ""
        FirstExchangeTag = ""
        LastExchangeTag = ""
    End Sub

    ''' <summary>
    ''' There is no leading marker here, and tags go out as short strings, so non-numeric tags
    ''' survive. BaseParseMessageBytes must read exactly this order.
    ''' </summary>
    Protected Sub BaseBuildMessageBytes(poWriter As IO.BinaryWriter)

        WriteShortString(poWriter, UniqueID)
        WriteShortString(poWriter, AccountID)
        WriteShortString(poWriter, MarketID)
        Write7BitDatetime(poWriter, Time)
        Write7BitDatetime(poWriter, ExchangeTime)
        WriteInt(poWriter, CInt(Change), IntSize.Byte)
        WriteInt(poWriter, CInt(Status), IntSize.Byte)
        WriteShortString(poWriter, StatusDetail)
        WriteInt(poWriter, CInt(ResponsePending), IntSize.Byte)
        WriteShortString(poWriter, FirstExchangeTag)
        WriteShortString(poWriter, LastExchangeTag)
        WriteShortString(poWriter, ExchangeSvr)
        WriteShortString(poWriter, AccountSvr)
        WriteShortString(poWriter, UserSvr)

    End Sub

    ''' <summary>
    ''' Mirror of BaseBuildMessageBytes. UniqueID and AccountID are upper-cased on read, so a
    ''' lower-case ID that was sent returns in upper case.
    ''' </summary>
    Protected Sub BaseParseMessageBytes(poReader As IO.BinaryReader)

        UniqueID = UCase(ReadShortString(poReader))
        AccountID = UCase(ReadShortString(poReader))
        MarketID = ReadShortString(poReader)
        Time = Read7BitDateTime(poReader)
        ExchangeTime = Read7BitDateTime(poReader)
        Change = ReadInt(poReader, IntSize.Byte)
        Status = ReadInt(poReader, IntSize.Byte)
        StatusDetail = ReadShortString(poReader)
        ResponsePending = ReadInt(poReader, IntSize.Byte)
        FirstExchangeTag = ReadShortString(poReader)
        LastExchangeTag = ReadShortString(poReader)
        ExchangeSvr = ReadShortString(poReader)
        AccountSvr = ReadShortString(poReader)
        UserSvr = ReadShortString(poReader)

    End Sub

    ''' <summary>
    ''' Enum fields are saved as their integer values via CType, and times are passed directly as
    ''' DateTime, unlike the string forms in MsgOrderUpdateBase.BaseToXML.
    ''' </summary>
    Protected Sub BaseToXML(poNode As Xml.XmlNode)

        SaveAttribute(poNode, "UniqueID", UniqueID)
        SaveAttribute(poNode, "AccountID", AccountID)
        SaveAttribute(poNode, "MarketID", MarketID)
        SaveAttribute(poNode, "Time", Time)
        SaveAttribute(poNode, "ExchangeTime", ExchangeTime)
        SaveAttribute(poNode, "Change", CType(Change, Integer))
        SaveAttribute(poNode, "Status", CType(Status, Integer))
        SaveAttribute(poNode, "StatusDetail", StatusDetail)
        SaveAttribute(poNode, "ResponsePending", CType(ResponsePending, Integer))
        SaveAttribute(poNode, "FirstExchangeTag", FirstExchangeTag)
        SaveAttribute(poNode, "LastExchangeTag", LastExchangeTag)
        SaveAttribute(poNode, "ExchangeSvr", ExchangeSvr)
        SaveAttribute(poNode, "AccountSvr", AccountSvr)
        SaveAttribute(poNode, "UserSvr", UserSvr)

    End Sub


End Class
