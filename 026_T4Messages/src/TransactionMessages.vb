' Holds the fields shared by exchange order updates and serialises them in two binary layouts.
' MsgExOrderUpdateBase writes strings with BinaryWriter.Write, times as Int64 ticks and the nested
' message header as Int16, Int16 and Int32. MsgExOrderUpdateBaseD writes the same fields through
' WriteShortString, Write7BitDatetime and Write7BitInt. Both classes offer protected helpers to
' initialise, build, parse and export to XML, and each parse routine must read fields in exactly
' the order its build routine writes them. CopyFrom moves every field from the first layout's
' class into the second.
Option Explicit On
Option Strict On
Imports System.IO

''' <summary>
''' Order-update fields plus helpers for the fixed-width layout; the category is always
''' MessageCategory.Order.
''' </summary>
<Obsolete("Not needed when all servers are running 4.7.15", False)>
Public MustInherit Class MsgExOrderUpdateBase
    Inherits Message

    Public MessageID As String
    Public UniqueID As String
    Public AccountID As String
    Public MarketID As String
    Public Time As Date
    Public ExchangeTime As Date
    Public ExchangeSvr As String
    Public FirstExchangeTag As String
    Public LastExchangeTag As String
    ''' <summary>
    ''' Optional nested message. Nothing is written as type -1 and read back as Nothing.
    ''' </summary>
    Public ExchangeMessage As Message

    '-----------------------------------------------------------------------
    ' Description:  Creates the message
    '-----------------------------------------------------------------------
    Protected Sub New(ByVal penType As MessageType, ByVal piMessageVersion As Short)
        ' Only the type and version come from the subclass; the category is fixed.
        MyBase.New(penType, MessageCategory.Order, piMessageVersion)
    End Sub

    '-----------------------------------------------------------------------
    ' Description:  Parses the given message
    '-----------------------------------------------------------------------
    Protected Sub New(ByVal penType As MessageType, ByVal piReadMessageVersion As Short, ByVal piLatestMessageVersion As Short, ByVal pbData() As Byte)
        ' The base receives both the version the data was written with and the latest version,
        ' along with the bytes.
        MyBase.New(penType, MessageCategory.Order, piReadMessageVersion, piLatestMessageVersion, pbData, True)
    End Sub


    '-----------------------------------------------------------------------
    ' Description:  Intializes the base-message fields
    '-----------------------------------------------------------------------
    Protected Sub BaseInitMessageData()
        ' An upper-cased 36-character GUID string gives each initialised message its own
        ' MessageID. Time and ExchangeTime are not reset here.
        MessageID = UCase(Guid.NewGuid.ToString)
        UniqueID = ""
        AccountID = ""
        MarketID = ""
        ExchangeSvr = ""
        FirstExchangeTag = ""
        LastExchangeTag = ""
    End Sub


    '-----------------------------------------------------------------------
    ' Description:  Serializes the base-message
    '-----------------------------------------------------------------------
    Protected Sub BaseBuildMessageBytes(ByVal poWriter As BinaryWriter)
        ' Values are wrapped in IfNull with an empty default before BinaryWriter.Write(String).
        ' That method throws on Nothing and writes a 7-bit length prefix followed by UTF-8 bytes.
        poWriter.Write(IfNull(MessageID, ""))
        poWriter.Write(IfNull(UniqueID, ""))
        poWriter.Write(IfNull(AccountID, ""))
        poWriter.Write(IfNull(MarketID, ""))
        ' Dates are stored as raw Int64 ticks, so DateTime.Kind is lost; an unset Date writes 0.
        poWriter.Write(Time.Ticks)
        poWriter.Write(ExchangeTime.Ticks)
        poWriter.Write(IfNull(ExchangeSvr, ""))
        ' The exchange tags use WriteShortString, not Write, so ReadShortString must be used to
        ' read them back.
        WriteShortString(poWriter, FirstExchangeTag)
        WriteShortString(poWriter, LastExchangeTag)
        ' Nested layout: Int16 type, version, Int32 byte count, then the bytes. The reader reads
        ' the version as Int16, so it must stay two bytes.
        If Not ExchangeMessage Is Nothing Then
            poWriter.Write(CShort(ExchangeMessage.MessageType))
            poWriter.Write(ExchangeMessage.MessageVersion)
            poWriter.Write(ExchangeMessage.Bytes.Length)
            poWriter.Write(ExchangeMessage.Bytes)
        Else
            ' The reader tests type >= 0, so any negative type, not only -1, means there is no
            ' nested message.
            poWriter.Write(CShort(-1))
        End If
    End Sub


    '-----------------------------------------------------------------------
    ' Description:  De-serializes the base-message fields
    '-----------------------------------------------------------------------
    Protected Sub BaseParseMessageBytes(ByVal poReader As BinaryReader)
        ' Reads in write order. MessageID, UniqueID and AccountID are upper-cased on read, while
        ' MarketID and ExchangeSvr are kept as written.
        MessageID = UCase(poReader.ReadString)
        UniqueID = UCase(poReader.ReadString)
        AccountID = UCase(poReader.ReadString)
        MarketID = poReader.ReadString
        ' New Date(ticks) rebuilds the value with Kind Unspecified.
        Time = New Date(poReader.ReadInt64)
        ExchangeTime = New Date(poReader.ReadInt64)
        ExchangeSvr = poReader.ReadString
        FirstExchangeTag = ReadShortString(poReader)
        LastExchangeTag = ReadShortString(poReader)
        Dim messageTypeInt As Short = poReader.ReadInt16
        If messageTypeInt >= 0 Then
            Dim exchangeMsgVer As Short = poReader.ReadInt16()
            Dim length As Integer = poReader.ReadInt32()
            ' BinaryReader.ReadBytes returns fewer bytes than requested at the end of the stream;
            ' the bytes go to GetMessageFromMessageType with the type and version.
            Dim bytes() As Byte = poReader.ReadBytes(length)
            ExchangeMessage = Message.GetMessageFromMessageType(messageTypeInt, exchangeMsgVer, bytes)
        Else
            ExchangeMessage = Nothing
        End If
    End Sub

    '-----------------------------------------------------------------------
    ' Description:  Exports message into XML
    '-----------------------------------------------------------------------
    Protected Sub BaseToXML(ByVal poNode As Xml.XmlNode)
        ' Writes onto the caller's node, and MessageID is not exported. Time goes through
        ' Date.ToString, which follows the current culture, while ExchangeTime is passed to
        ' SaveAttribute as a Date.
        XMLUtil.SaveAttribute(poNode, "UniqueID", UniqueID)
        XMLUtil.SaveAttribute(poNode, "AccountID", AccountID)
        XMLUtil.SaveAttribute(poNode, "MarketID", MarketID)
        XMLUtil.SaveAttribute(poNode, "Time", Time.ToString)
        XMLUtil.SaveAttribute(poNode, "ExchangeTime", ExchangeTime)
        XMLUtil.SaveAttribute(poNode, "FirstExchangeTag", FirstExchangeTag)
        XMLUtil.SaveAttribute(poNode, "LastExchangeTag", LastExchangeTag)
        XMLUtil.SaveAttribute(poNode, "ExchangeSvr", ExchangeSvr)
        If Not ExchangeMessage Is Nothing Then
            Dim exchangeMessageNode As Xml.XmlNode = poNode.OwnerDocument.CreateNode(Xml.XmlNodeType.Element, "ExchangeMessage", "")
            poNode.AppendChild(exchangeMessageNode)
            XMLUtil.SaveAttribute(poNode, "Type", ExchangeMessage.MessageType.ToString)
            XMLUtil.SaveAttribute(poNode, "Version", ExchangeMessage.MessageVersion)
            XMLUtil.SaveAttribute(poNode, "Length", ExchangeMessage.Length)
        End If
    End Sub
End Class

'##########################################################################
'##########################################################################

Public MustInherit Class MsgExOrderUpdateBaseD
    Inherits Message

    ''' <summary>
    ''' The field set mirrors MsgExOrderUpdateBase so that CopyFrom can move each value one to one.
    ''' </summary>
    Public MessageID As String
    Public UniqueID As String
    Public AccountID As String
    Public MarketID As String
    Public Time As Date
    Public ExchangeTime As Date
    Public ExchangeSvr As String
    Public FirstExchangeTag As String
    Public LastExchangeTag As String
    Public ExchangeMessage As Message

    '-----------------------------------------------------------------------
    ' Description:  Creates the message
    '-----------------------------------------------------------------------
    Protected Sub New(ByVal penType As MessageType, ByVal piMessageVersion As Short)
        MyBase.New(penType, MessageCategory.Order, piMessageVersion)
    End Sub

    '-----------------------------------------------------------------------
    ' Description:  Parses the given message
    '-----------------------------------------------------------------------
    Protected Sub New(ByVal penType As MessageType, ByVal piReadMessageVersion As Short, ByVal piLatestMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(penType, MessageCategory.Order, piReadMessageVersion, piLatestMessageVersion, pbData, True)
    End Sub

    <Obsolete("Not needed when all servers are running 4.7.15", False)>
    Protected Sub CopyFrom(ByVal poMessage As MsgExOrderUpdateBase)
        ' The base Message tag data is copied first, then each field. ExchangeMessage ends up as
        ' the same object reference as in the source, not a copy.
        TagDataCopyFrom(poMessage)
        MessageID = poMessage.MessageID
        UniqueID = poMessage.UniqueID
        AccountID = poMessage.AccountID
        MarketID = poMessage.MarketID
        Time = poMessage.Time
        ExchangeTime = poMessage.ExchangeTime
        ExchangeSvr = poMessage.ExchangeSvr
        FirstExchangeTag = poMessage.FirstExchangeTag
        LastExchangeTag = poMessage.LastExchangeTag
        ExchangeMessage = poMessage.ExchangeMessage
    End Sub

    '-----------------------------------------------------------------------
    ' Description:  Intializes the base-message fields
    '-----------------------------------------------------------------------
    Protected Sub BaseInitMessageData()
        ' Uses the same defaults as the other class, with a fresh upper-case GUID and empty
        ' strings; the dates are left as they were.
        MessageID = UCase(Guid.NewGuid.ToString)
        UniqueID = ""
        AccountID = ""
        MarketID = ""
        ExchangeSvr = ""
        FirstExchangeTag = ""
        LastExchangeTag = ""
    End Sub


    '-----------------------------------------------------------------------
    ' Description:  Serializes the base-message
    '-----------------------------------------------------------------------
    Protected Sub BaseBuildMessageBytes(ByVal poWriter As BinaryWriter)
        ' Every string, MessageID included, goes through WriteShortString. The resulting bytes
        ' cannot be read by MsgExOrderUpdateBase.BaseParseMessageBytes, nor the reverse.
        WriteShortString(poWriter, MessageID)
        WriteShortString(poWriter, UniqueID)
        WriteShortString(poWriter, AccountID)
        WriteShortString(poWriter, MarketID)
        ' Times use Write7BitDatetime and are read back by Read7BitDatetime in the same position.
        Write7BitDatetime(poWriter, Time)
        Write7BitDatetime(poWriter, ExchangeTime)
        WriteShortString(poWriter, ExchangeSvr)
        WriteShortString(poWriter, FirstExchangeTag)
        WriteShortString(poWriter, LastExchangeTag)

        If Not ExchangeMessage Is Nothing Then
            ' Type, version and length are all variable-length 7-bit integers here, and -1 again
            ' marks that there is no nested message.
            Write7BitInt(poWriter, ExchangeMessage.MessageType)
            Write7BitInt(poWriter, ExchangeMessage.MessageVersion)
            Write7BitInt(poWriter, ExchangeMessage.Bytes.Length)
            poWriter.Write(ExchangeMessage.Bytes)
        Else
            Write7BitInt(poWriter, -1)
        End If
    End Sub


    '-----------------------------------------------------------------------
    ' Description:  De-serializes the base-message fields
    '-----------------------------------------------------------------------
    Protected Sub BaseParseMessageBytes(ByVal poReader As BinaryReader)
        ' Mirrors BaseBuildMessageBytes field for field; the same three IDs are upper-cased as in
        ' the other class.
        MessageID = UCase(ReadShortString(poReader))
        UniqueID = UCase(ReadShortString(poReader))
        AccountID = UCase(ReadShortString(poReader))
        MarketID = ReadShortString(poReader)
        Time = Read7BitDatetime(poReader)
        ExchangeTime = Read7BitDatetime(poReader)
        ExchangeSvr = ReadShortString(poReader)
        FirstExchangeTag = ReadShortString(poReader)
        LastExchangeTag = ReadShortString(poReader)
        ' Read7BitInt returns an Integer. A non-negative value is cast to MessageType, and the
        ' version is narrowed with CShort before GetMessageFromMessageType.
        Dim messageTypeInt As Integer = Read7BitInt(poReader)
        If messageTypeInt >= 0 Then
            Dim exchangeMsgVer As Integer = Read7BitInt(poReader)
            Dim length As Integer = Read7BitInt(poReader)
            Dim bytes() As Byte = poReader.ReadBytes(length)
            ExchangeMessage = Message.GetMessageFromMessageType(CType(messageTypeInt, MessageType), CShort(exchangeMsgVer), bytes)
        Else
            ExchangeMessage = Nothing
        End If
    End Sub

    '-----------------------------------------------------------------------
    ' Description:  Exports message into XML
    '-----------------------------------------------------------------------
    Protected Sub BaseToXML(ByVal poNode As Xml.XmlNode)
        ' Unlike the other class, Time is passed as a Date, the same way as ExchangeTime;
        ' MessageID is again not exported.
        XMLUtil.SaveAttribute(poNode, "UniqueID", UniqueID)
        XMLUtil.SaveAttribute(poNode, "AccountID", AccountID)
        XMLUtil.SaveAttribute(poNode, "MarketID", MarketID)
        XMLUtil.SaveAttribute(poNode, "Time", Time)
        XMLUtil.SaveAttribute(poNode, "ExchangeTime", ExchangeTime)
        XMLUtil.SaveAttribute(poNode, "FirstExchangeTag", FirstExchangeTag)
        XMLUtil.SaveAttribute(poNode, "LastExchangeTag", LastExchangeTag)
        XMLUtil.SaveAttribute(poNode, "ExchangeSvr", ExchangeSvr)
        If Not ExchangeMessage Is Nothing Then
            Dim exchangeMessageNode As Xml.XmlNode = poNode.OwnerDocument.CreateNode(Xml.XmlNodeType.Element, "ExchangeMessage", "")
            poNode.AppendChild(exchangeMessageNode)
            XMLUtil.SaveAttribute(poNode, "Type", ExchangeMessage.MessageType.ToString)
            XMLUtil.SaveAttribute(poNode, "Version", ExchangeMessage.MessageVersion)
            XMLUtil.SaveAttribute(poNode, "Length", ExchangeMessage.Length)
        End If
    End Sub
End Class
