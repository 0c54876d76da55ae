' A list message that groups order updates for one market and account; MessageArray keeps and
' serializes the list itself. The header (market, account and the Historical flag) is written
' before the base list bytes and read back in the same order, using BinaryWriter's length-prefixed
' strings. AccountID is upper-cased on reading, so a lower-case ID that is sent comes back
' upper-case. MsgOrderUpdateMulti2 and MsgOrderUpdateMultiD read this header and the list entries
' to build their own layouts.
Imports System.IO
Imports System.Text
Imports System.Xml
Imports T4.Messages.MessageCategory

<Obsolete("Not needed when all clients are running 4.7.14")>
Public Class MsgOrderUpdateMulti
    Inherits MessageArray

    Public MarketID As String
    Public AccountID As String
    Public Historical As Boolean 'TRUE = the request shouldn't be listed on market maps
                                 '       Shouldn't update the last tick time
                                 '       Shouldn't add to notifications
                                 '       Shouldn't calculate postionsm etc...

    Public Sub New()

        MyBase.New(T4.Messages.MessageType.OrderUpdateMulti, T4.Messages.MessageCategory.Order)

    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())

        MyBase.New(T4.Messages.MessageType.OrderUpdateMulti, T4.Messages.MessageCategory.Order, piMessageVersion, pbData)

    End Sub

    Protected Overrides Sub InitMessageData()

        BaseInitMessageData()

        MarketID = ""
        AccountID = ""
        Historical = False

    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim oMemoryStream As MemoryStream
        Dim oBinaryWriter As BinaryWriter

        oMemoryStream = New MemoryStream
        oBinaryWriter = New BinaryWriter(oMemoryStream, Encoding.UTF8)

        ' The header goes ahead of the list bytes, and ParseMessageBytes reads these three fields
        ' first, so the two orders must change together.
        oBinaryWriter.Write(Message.IfNull(MarketID, ""))
        oBinaryWriter.Write(Message.IfNull(AccountID, ""))
        oBinaryWriter.Write(Historical)

        BaseBuildMessageBytes(oBinaryWriter)

        Return oMemoryStream.ToArray()

    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        Dim oMemoryStream As MemoryStream
        Dim oBinaryReader As BinaryReader

        oMemoryStream = New MemoryStream(pbData)
        oBinaryReader = New BinaryReader(oMemoryStream, Encoding.UTF8)

        MarketID = oBinaryReader.ReadString
        AccountID = UCase(oBinaryReader.ReadString)
        Historical = oBinaryReader.ReadBoolean

        BaseParseMessageBytes(oBinaryReader)

    End Sub

    Protected Overrides Function BuildMessageXML() As String

        Dim oXmlDoc As XmlDocument
        Dim oMessage As XmlNode

        oXmlDoc = New XmlDocument
        oMessage = oXmlDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        oXmlDoc.AppendChild(oMessage)

        XMLUtil.SaveAttribute(oMessage, "MarketID", MarketID)
        XMLUtil.SaveAttribute(oMessage, "AccountID", AccountID)
        ' Historical is saved as its ToString text, for example True.
        XMLUtil.SaveAttribute(oMessage, "Historical", Historical.ToString)

        ' List entries are added after the header attributes, inside the same root element.
        ListToXML(oMessage)

        Return oMessage.OuterXml

    End Function

End Class
