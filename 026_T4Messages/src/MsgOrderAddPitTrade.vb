Option Strict Off
Option Explicit On
Imports T4.Serialization

Imports System.Text
Imports System.Xml

''' <summary>
''' Message class that stores add pit trade request to the server (T3Trader->T3System->T3Server)
''' </summary>
Public Class MsgOrderAddPitTrade
    Inherits Message

    ''' <summary>
    ''' Version 2 appends HasDecimalPrices and then Price after Time. Version-1 data ends at
    ''' Time.
    ''' </summary>
    Const mciMessageVersion As Short = 2

    ''' <summary>
    ''' Account ID
    ''' </summary>
    Public AccountID As String
    ''' <summary>
    ''' Exchange ID
    ''' </summary>
    Public ExchangeID As String
    ''' <summary>
    ''' Market ID
    ''' </summary>
    Public MarketID As String
    ''' <summary>
    ''' ID of the user that submitted the order
    ''' </summary>
    Public UserID As String
    ''' <summary>
    ''' Name of the user that submitted the order
    ''' </summary>
    Public UserName As String
    ''' <summary>
    ''' IP of the client that submitted the order
    ''' </summary>
    Public UserAddress As String
    ''' <summary>
    ''' T3-SessionID of the user
    ''' </summary>
    Public SessionID As String
    ''' <summary>
    ''' T3-AppID used by the user when submitting the order
    ''' </summary>
    Public AppID As String
    ''' <summary>
    ''' Name of the app used by the user when submitting the order
    ''' </summary>
    Public AppName As String
    ''' <summary>
    ''' TT-Roles of the user in XML format
    ''' </summary>
    Public UserRoles As String
    ''' <summary>
    ''' TT-UserSvr of the user
    ''' </summary>
    Public UserSvr As String
    ''' <summary>
    ''' ID of the request
    ''' </summary>
    Public UniqueID As String

    ''' <summary>
    ''' trade price in ticks
    ''' </summary>
    <Obsolete("Use Price Instead")>
    Public Ticks As Integer

    Public Price As Price?

    ''' <summary>
    ''' volume size of the trade
    ''' </summary>
    Public Volume As Integer

    ''' <summary>
    ''' exchange/market trade id
    ''' </summary>
    ''' <remarks>
    ''' optional</remarks>
    Public ExchangeTradeID As String

    ''' <summary>
    ''' time of the trade
    ''' </summary>
    ''' <remarks>
    ''' optional</remarks>
    Public Time As Date

    Public HasDecimalPrices As Boolean
    ''' <summary>
    ''' Public constructor
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.OrderAddPitTrade, MessageCategory.Order, mciMessageVersion)
    End Sub

    Public Sub New(piMessageVersion As Short, pbData As Byte())
        MyBase.New(MessageType.OrderAddPitTrade, MessageCategory.Order, piMessageVersion, mciMessageVersion, pbData, True)
    End Sub

    ''' <summary>
    ''' Initializes module-level variables to Nothing for message fields that are arrays or collections, to defaults in other cases. Always call the base MessageType Initialize function
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        AccountID = ""
        ExchangeID = ""
        MarketID = ""
        UserID = ""
        UserName = ""
        UserAddress = ""
        SessionID = ""
        AppID = ""
        AppName = ""
        UserRoles = ""
        UserSvr = ""
        UniqueID = ""
        ExchangeTradeID = ""
    End Sub

    ''' <summary>
    ''' Serialize the message to a byte array for sending on the network. Always call the base MessageType function to ensure that the common Message values are serialized.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        ' Fields are written from the first byte with no base call before them. The parse side
        ' likewise starts reading AccountID directly.
        Dim mstmBuffer As New System.IO.MemoryStream
        Dim mobwWriter As New System.IO.BinaryWriter(mstmBuffer, System.Text.Encoding.UTF8)
        Message.WriteShortString(mobwWriter, AccountID)
        Message.WriteShortString(mobwWriter, ExchangeID)
        Message.WriteShortString(mobwWriter, MarketID)
        Message.WriteShortString(mobwWriter, UserID)
        Message.WriteShortString(mobwWriter, UserName)
        Message.WriteShortString(mobwWriter, UserAddress)
        Message.WriteShortString(mobwWriter, SessionID)
        Message.WriteShortString(mobwWriter, AppID)
        Message.WriteShortString(mobwWriter, AppName)
        ' UserRoles holds XML and goes through BinaryWriter.Write, not WriteShortString, so
        ' the reader must use ReadString. BinaryWriter.Write throws on Nothing, which is why
        ' InitMessageData sets it to "".
        mobwWriter.Write(UserRoles)
        Message.WriteShortString(mobwWriter, UserSvr)
        Message.WriteShortString(mobwWriter, UniqueID)
        ' Ticks is still sent next to Price, keeping the version-1 layout for readers that
        ' stop at Time.
        mobwWriter.Write(Ticks)
        mobwWriter.Write(Volume)
        Message.WriteShortString(mobwWriter, ExchangeTradeID)
        ' Time is optional. An unset Date has zero ticks, so it is sent as 0 and read back as
        ' 0001-01-01.
        mobwWriter.Write(Time.Ticks)
        Message.WriteBoolean(mobwWriter, HasDecimalPrices)

        ' Price comes after HasDecimalPrices. The parser reads them in that order inside the
        ' version check.
        Message.WritePrice(mobwWriter, Price)

        Return mstmBuffer.ToArray
    End Function

    ''' <summary>
    ''' Parse the serialized message bytes into the module-level variables. Always call the base MessageType function to ensure that the common Message values are parsed.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        Dim mstmBuffer As New System.IO.MemoryStream(pbData)
        Dim mobwReader As New System.IO.BinaryReader(mstmBuffer, System.Text.Encoding.UTF8)
        AccountID = Message.ReadShortString(mobwReader)
        ExchangeID = Message.ReadShortString(mobwReader)
        MarketID = Message.ReadShortString(mobwReader)
        ' UserID, SessionID and AppID are upper-cased on read only. The receiver sees
        ' uppercase, but the sender's object keeps the casing it was given.
        UserID = UCase(Message.ReadShortString(mobwReader))
        UserName = Message.ReadShortString(mobwReader)
        UserAddress = Message.ReadShortString(mobwReader)
        SessionID = UCase(Message.ReadShortString(mobwReader))
        AppID = UCase(Message.ReadShortString(mobwReader))
        AppName = Message.ReadShortString(mobwReader)
        UserRoles = mobwReader.ReadString
        UserSvr = Message.ReadShortString(mobwReader)
        UniqueID = Message.ReadShortString(mobwReader)
        Ticks = mobwReader.ReadInt32()
        Volume = mobwReader.ReadInt32()
        ExchangeTradeID = Message.ReadShortString(mobwReader)
        Time = New Date(mobwReader.ReadInt64)
        ' For version-1 data, HasDecimalPrices and Price are not assigned and keep the values
        ' they had before parsing.
        If MessageVersion > 1 Then
            HasDecimalPrices = Message.ReadBoolean(mobwReader)
            Price = Message.ReadPrice(mobwReader)
        End If

    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim xmlDoc As New XmlDocument
        Dim mxmlNodeMessage As XmlNode = xmlDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        xmlDoc.AppendChild(mxmlNodeMessage)
        XMLUtil.SaveAttribute(mxmlNodeMessage, "AccountID", AccountID)
        XMLUtil.SaveAttribute(mxmlNodeMessage, "MarketID", MarketID)
        XMLUtil.SaveAttribute(mxmlNodeMessage, "ExchangeID", ExchangeID)
        XMLUtil.SaveAttribute(mxmlNodeMessage, "UserID", UserID)
        XMLUtil.SaveAttribute(mxmlNodeMessage, "UserName", UserName)
        XMLUtil.SaveAttribute(mxmlNodeMessage, "UserAddress", UserAddress)
        XMLUtil.SaveAttribute(mxmlNodeMessage, "SessionID", SessionID)
        XMLUtil.SaveAttribute(mxmlNodeMessage, "AppID", AppID)
        XMLUtil.SaveAttribute(mxmlNodeMessage, "AppName", AppName)
        XMLUtil.SaveAttribute(mxmlNodeMessage, "UserRoles", UserRoles)
        XMLUtil.SaveAttribute(mxmlNodeMessage, "UserSvr", UserSvr)
        XMLUtil.SaveAttribute(mxmlNodeMessage, "UniqueID", UniqueID)
        XMLUtil.SaveAttribute(mxmlNodeMessage, "Ticks", Ticks.ToString)
        XMLUtil.SaveAttribute(mxmlNodeMessage, "Price", Price)
        XMLUtil.SaveAttribute(mxmlNodeMessage, "Volume", Volume.ToString)
        XMLUtil.SaveAttribute(mxmlNodeMessage, "ExchangeTradeID", ExchangeTradeID)
        ' Culture-dependent text, for display only.
        XMLUtil.SaveAttribute(mxmlNodeMessage, "Time", Time.ToString)
        XMLUtil.SaveAttribute(mxmlNodeMessage, "HasDecimalPrices", HasDecimalPrices)
        Return mxmlNodeMessage.OuterXml
    End Function
End Class
