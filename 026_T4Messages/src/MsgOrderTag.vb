' Pairs a Tag string with an order's UniqueID, together with the account, market and user session
' details, and converts the message to and from binary and to XML. Only version 1 exists, so
' BuildMessageBytes and ParseMessageBytes use one fixed field order with no version guards. Each
' read must mirror its write exactly.
Imports System.Text
Imports System.Xml
Imports System.IO

Public Class MsgOrderTag
    Inherits Message

    Private Const mciMessageVersion As Short = 1

    Public AccountID As String
    Public ExchangeID As String
    Public MarketID As String
    Public UserID As String
    Public UserName As String
    Public UserAddress As String
    Public SessionID As String
    Public AppID As String
    Public AppName As String
    Public UserRoles As String
    Public UserSvr As String


    Public UniqueID As String
    Public Tag As String
    Public Time As DateTime

    Public Sub New()
        MyBase.New(MessageType.OrderTag, MessageCategory.Order, mciMessageVersion)
    End Sub

    Public Sub New(piMessageVersion As Short, pbData As Byte())
        MyBase.New(MessageType.OrderTag, MessageCategory.Order, piMessageVersion, mciMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Time is not assigned here; ParseMessageBytes sets it from ticks.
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
        Tag = ""
    End Sub

    ''' <summary>
    ''' The field order has no tags or lengths, so it must stay identical to ParseMessageBytes.
    ''' UserRoles alone uses BinaryWriter's length-prefixed Write(String) instead of
    ''' WriteShortString, and the reader uses ReadString at the same position.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMemStream As New MemoryStream
        Dim oWriter As New BinaryWriter(oMemStream, Encoding.UTF8)

        WriteShortString(oWriter, AccountID)
        WriteShortString(oWriter, ExchangeID)
        WriteShortString(oWriter, MarketID)
        WriteShortString(oWriter, UserID)
        WriteShortString(oWriter, UserName)
        WriteShortString(oWriter, UserAddress)
        WriteShortString(oWriter, SessionID)
        WriteShortString(oWriter, AppID)
        WriteShortString(oWriter, AppName)
        oWriter.Write(UserRoles)
        WriteShortString(oWriter, UserSvr)
        WriteShortString(oWriter, UniqueID)
        WriteShortString(oWriter, Tag)
        oWriter.Write(Time.Ticks)

        Return oMemStream.ToArray()

    End Function

    ''' <summary>
    ''' UserID, SessionID and AppID are upper-cased on read. UniqueID and AccountID are kept as
    ''' sent, unlike in MsgOrderSubmission2.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(pbData As Byte())
        Dim oMemStream As New MemoryStream(pbData)
        Dim oReader As New BinaryReader(oMemStream, Encoding.UTF8)

        AccountID = ReadShortString(oReader)
        ExchangeID = ReadShortString(oReader)
        MarketID = ReadShortString(oReader)
        UserID = UCase(ReadShortString(oReader))
        UserName = ReadShortString(oReader)
        UserAddress = ReadShortString(oReader)
        SessionID = UCase(ReadShortString(oReader))
        AppID = UCase(ReadShortString(oReader))
        AppName = ReadShortString(oReader)
        UserRoles = oReader.ReadString
        UserSvr = ReadShortString(oReader)
        UniqueID = ReadShortString(oReader)
        Tag = ReadShortString(oReader)
        ' The ticks restore the same date and time value, with DateTimeKind Unspecified.
        Time = New Date(oReader.ReadInt64)

    End Sub


    ''' <summary>
    ''' Attribute order here differs from the binary order, which does not matter for XML. Time is
    ''' formatted with the current culture through ToString.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim oDoc = New XMLDocument
        Dim oNode As XmlNode

        oNode = oDoc.CreateNode(XmlNodeType.Element, MessageType.ToString(), "")
        oDoc.AppendChild(oNode)

        XMLUtil.SaveAttribute(oNode, "AccountID", AccountID)
        XMLUtil.SaveAttribute(oNode, "MarketID", MarketID)
        XMLUtil.SaveAttribute(oNode, "ExchangeID", ExchangeID)
        XMLUtil.SaveAttribute(oNode, "UserID", UserID)
        XMLUtil.SaveAttribute(oNode, "UserName", UserName)
        XMLUtil.SaveAttribute(oNode, "UserAddress", UserAddress)
        XMLUtil.SaveAttribute(oNode, "SessionID", SessionID)
        XMLUtil.SaveAttribute(oNode, "AppID", AppID)
        XMLUtil.SaveAttribute(oNode, "AppName", AppName)
        XMLUtil.SaveAttribute(oNode, "UserRoles", UserRoles)
        XMLUtil.SaveAttribute(oNode, "UserSvr", UserSvr)
        XMLUtil.SaveAttribute(oNode, "UniqueID", UniqueID)
        XMLUtil.SaveAttribute(oNode, "Tag", Tag)
        XMLUtil.SaveAttribute(oNode, "Time", Time.ToString)

        Return oNode.OuterXml

    End Function

End Class
