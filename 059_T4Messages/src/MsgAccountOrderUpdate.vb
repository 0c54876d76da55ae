' Carries a status update for one order on one account and market as a versioned Message. The
' parameterless constructor prepares an outgoing instance at local version 1. The byte-array
' constructor passes the sender's version and payload to the base class for parsing.
' BuildMessageBytes writes the fields in a fixed order that ParseMessageBytes reads back one to
' one, and BuildMessageXML renders them as attributes of one element.
Imports System.IO
Imports System.Text

Public Class MsgAccountOrderUpdate
    Inherits Message

    ''' <summary>
    ''' Only one layout exists, so ParseMessageBytes makes no version checks.
    ''' </summary>
    Private Const mciMessageVersion As Int16 = 1

    Public AccountID As String              ' Account
    Public UniqueID As String
    Public MarketID As String
    Public Status As OrderStatus
    Public StatusDetail As String

    'This constructor is used to build a MsgAccountOrderUpdate to be sent
    Public Sub New()
        MyBase.New(MessageType.AccountOrderUpdate, MessageCategory.Order, mciMessageVersion)
    End Sub

    'This constructor is used to parse a MsgAccountOrderUpdate from an incoming message
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData As Byte())
        MyBase.New(MessageType.AccountOrderUpdate, MessageCategory.Order, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

    ''' <summary>
    ''' Status is not assigned here; on a new instance it holds the enum's zero value.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        AccountID = ""
        UniqueID = ""
        MarketID = ""
        StatusDetail = ""
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim loBytes As New MemoryStream
        Dim loWriter As New BinaryWriter(loBytes, Encoding.UTF8)

        loWriter.Write(Message.IfNull(AccountID, ""))
        loWriter.Write(Message.IfNull(UniqueID, ""))
        loWriter.Write(Message.IfNull(MarketID, ""))
        ' Status travels as its Int32 value. CType on the receiving side converts any integer,
        ' including one that no OrderStatus member names.
        loWriter.Write(CInt(Status))
        loWriter.Write(Message.IfNull(StatusDetail, ""))

        Return loBytes.ToArray
    End Function
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim loBytes As New MemoryStream(pbData)
        Dim loReader As New BinaryReader(loBytes, Encoding.UTF8)

        ' AccountID and UniqueID are upper-cased on receipt, so "ord-7a" arrives as "ORD-7A";
        ' MarketID and StatusDetail keep their case.
        AccountID = UCase(loReader.ReadString)
        UniqueID = UCase(loReader.ReadString)
        MarketID = loReader.ReadString
        Status = CType(loReader.ReadInt32, OrderStatus)
        StatusDetail = loReader.ReadString
    End Sub
    Protected Overrides Function BuildMessageXML() As String
        Dim loDoc As New Xml.XmlDocument
        Dim loNode As Xml.XmlNode
        loNode = loDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        loDoc.AppendChild(loNode)

        XMLUtil.SaveAttribute(loNode, "AccountID", AccountID)
        XMLUtil.SaveAttribute(loNode, "MarketID", MarketID)
        XMLUtil.SaveAttribute(loNode, "UniqueID", UniqueID)
        ' The XML carries the Status member name from ToString, while the binary form carries its
        ' number.
        XMLUtil.SaveAttribute(loNode, "Status", Status.ToString)
        XMLUtil.SaveAttribute(loNode, "StatusDetail", StatusDetail)
        Return loNode.OuterXml
    End Function
End Class
