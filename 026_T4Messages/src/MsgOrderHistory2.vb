Option Explicit On
Option Strict On
Imports System.Text
Imports System.Xml
Imports T4.Serialization

''' <summary>
''' Order history request
''' </summary>
Public Class MsgOrderHistory2
    Inherits MessageArray

    ''' <summary>
    ''' the ID of the exchange
    ''' </summary>
    ''' <remarks>
    ''' null - all
    ''' MarketID = Exchange</remarks>
    Public MarketID As String
    ''' <summary>
    ''' the account which owns the order
    ''' </summary>
    Public AccountID As String
    ''' <summary>
    ''' the Unique ID of the order
    ''' </summary>
    ''' <remarks>
    ''' null-all</remarks>
    Public UniqueID As String

    Public Sub New()
        MyBase.New(MessageType.OrderHistory2, MessageCategory.Order)
    End Sub

    Public Sub New(piMessageVersion As Short, pbData As Byte())
        MyBase.New(MessageType.OrderHistory2, MessageCategory.Order, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Initializes module-level variables to Nothing for message fields that are arrays or collections, to defaults in other cases. Always call the base MessageType Initialize function
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
        ' Unset filters are sent as empty strings, not Nothing.
        MarketID = ""
        AccountID = ""
        UniqueID = ""
    End Sub

    ''' <summary>
    ''' Serialize the message to a byte array for sending on the network. Always call the base MessageType function to ensure that the common Message values are serialized.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim mstmBuffer As New System.IO.MemoryStream
        Dim mobwWriter As New System.IO.BinaryWriter(mstmBuffer, System.Text.Encoding.UTF8)
        ' The strings here come before the base array data, the reverse of the trade-leg
        ' messages. ParseMessageBytes must keep the same order.
        Message.WriteShortString(mobwWriter, UniqueID)
        Message.WriteShortString(mobwWriter, MarketID)
        Message.WriteShortString(mobwWriter, AccountID)
        BaseBuildMessageBytes(mobwWriter)
        Return mstmBuffer.ToArray
    End Function

    ''' <summary>
    ''' Parse the serialized message bytes into the module-level variables. Always call the base MessageType function to ensure that the common Message values are parsed.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        Dim mstmBuffer As New System.IO.MemoryStream(pbData)
        Dim mobwReader As New System.IO.BinaryReader(mstmBuffer, System.Text.Encoding.UTF8)
        ' UniqueID and AccountID are upper-cased on read. MarketID is kept as sent, so it
        ' matches case-sensitively.
        UniqueID = UCase(Message.ReadShortString(mobwReader))
        MarketID = Message.ReadShortString(mobwReader)
        AccountID = UCase(Message.ReadShortString(mobwReader))
        BaseParseMessageBytes(mobwReader)
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim xmlDoc As New XmlDocument
        Dim mxmlNodeMessage As XmlNode = xmlDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        xmlDoc.AppendChild(mxmlNodeMessage)
        XMLUtil.SaveAttribute(mxmlNodeMessage, "UniqueID", UniqueID)
        XMLUtil.SaveAttribute(mxmlNodeMessage, "MarketID", MarketID)
        XMLUtil.SaveAttribute(mxmlNodeMessage, "AccountID", AccountID)
        ' Array items are appended after the attributes.
        ListToXML(mxmlNodeMessage)
        Return mxmlNodeMessage.OuterXml
    End Function

End Class
