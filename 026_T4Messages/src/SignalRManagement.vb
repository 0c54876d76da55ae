' Defines three Misc-category messages. The connection message carries a user ID, a list of
' exchanges (each an ID and a market data type) and a list of contract IDs. The disconnection and
' heartbeat messages carry only a user ID. Each class has a constructor for the current version
' and one for received bytes. Each also has InitMessageData for defaults, ParseMessageBytes that
' reads the binary form in order, and BuildMessageXML for a readable form. Strings use
' BinaryWriter and BinaryReader's length-prefixed format with UTF8.
Imports T4
Imports System.IO
Imports System.Text
Imports System.Xml

Public Class MsgSignalRConnection
    Inherits Message

    Private Const mciMessageVersion As Short = 1

    Public UserId As String
    ''' <summary>
    ''' ParseMessageBytes resizes Exchanges and ContractIds to exactly the counts it reads.
    ''' </summary>
    Public Exchanges() As Exchange
    Public ContractIds() As String

    Public Sub New()

        MyBase.New(MessageType.SignalRConnection, MessageCategory.Misc, mciMessageVersion)

    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)

        MyBase.New(MessageType.SignalRConnection, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData)

    End Sub

    ''' <summary>
    ''' Leaves one-element arrays whose single slot is Nothing.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        UserId = ""
        ReDim Exchanges(0)
        ReDim ContractIds(0)
    End Sub

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        Dim loMem As New MemoryStream(pbData)
        Dim loReader As New BinaryReader(loMem, System.Text.Encoding.UTF8)
        ' UShort counts cap each list at 65535 entries.
        Dim liExchangesCount As UShort
        Dim liContractCount As UShort

        UserId = loReader.ReadString
        liExchangesCount = loReader.ReadUInt16
        ' The count is UShort, but subtracting the Integer literal gives an Integer. So a count of
        ' 0 gives ReDim Exchanges(-1), an empty array, and the loop runs zero times; a count of 3
        ' gives indices 0 to 2.
        ReDim Exchanges(liExchangesCount - 1)

        For liExchangeIndex As Integer = 0 To liExchangesCount - 1

            ' ReDim leaves every slot Nothing, so each entry needs its own New Exchange before the
            ' With block fills it.
            Exchanges(liExchangeIndex) = New Exchange
            With Exchanges(liExchangeIndex)
                .Id = loReader.ReadString
                ' One byte per exchange, converted to the MarketDataType enum with no range check.
                .MarketDataType = loReader.ReadByte
            End With

        Next

        ' The contract count comes only after all exchange entries, so the exchange loop must
        ' consume exactly liExchangesCount entries.
        liContractCount = loReader.ReadUInt16
        ReDim ContractIds(liContractCount - 1)
        For liContractIndex As Integer = 0 To liContractCount - 1
            ContractIds(liContractIndex) = loReader.ReadString()
        Next

    End Sub

    Protected Overrides Function BuildMessageXML() As String

        Dim loXMLDoc As New XmlDocument
        Dim loXMLParentNode As XmlNode = loXMLDoc.CreateNode(XmlNodeType.Element, [MessageType].ToString(), "")
        Dim loXMLNode As XmlNode
        loXMLDoc.AppendChild(loXMLParentNode)

        XMLUtil.SaveAttribute(loXMLParentNode, "UserId", UserId)

        ' Nothing entries, such as the one InitMessageData leaves, are skipped; entries parsed
        ' from bytes are never Nothing.
        For Each loExchange As Exchange In Exchanges
            If loExchange Is Nothing Then Continue For
            loXMLNode = loXMLDoc.CreateNode(XmlNodeType.Element, "ExchangeId", "")
            loXMLParentNode.AppendChild(loXMLNode)


            XMLUtil.SaveAttribute(loXMLNode, "Id", loExchange.Id)
            ' Enum ToString gives the member name, or the plain number when the byte matched no
            ' member.
            XMLUtil.SaveAttribute(loXMLNode, "MarketDataType", loExchange.MarketDataType.ToString)

        Next

        For Each lsContractId As String In ContractIds
            loXMLNode = loXMLDoc.CreateNode(XmlNodeType.Element, "ContractId", "")
            loXMLParentNode.AppendChild(loXMLNode)

            XMLUtil.SaveAttribute(loXMLNode, "Id", lsContractId)

        Next
        Return loXMLParentNode.OuterXml

    End Function

    ''' <summary>
    ''' Holds one exchange entry, filled by ParseMessageBytes.
    ''' </summary>
    Public Class Exchange
        Public Property Id As String
        Public Property MarketDataType As MarketDataType
    End Class


End Class

''' <summary>
''' The byte form is a single length-prefixed UTF8 string, and ParseMessageBytes reads exactly that
''' one string.
''' </summary>
Public Class MsgSignalRDisconnection
    Inherits Message

    Private Const mciMessageVersion As Short = 1

    Public UserId As String

    Public Sub New()

        MyBase.new(MessageType.SignalRDisconnection, MessageCategory.Misc, mciMessageVersion)

    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)

        MyBase.new(MessageType.SignalRDisconnection, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData)

    End Sub

    Protected Overrides Sub InitMessageData()

        UserId = ""

    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim loMem As New MemoryStream
        Dim loWriter As New BinaryWriter(loMem, System.Text.Encoding.UTF8)
        ' BinaryWriter.Write(String) throws ArgumentNullException if UserId is Nothing;
        ' InitMessageData sets it to an empty string.
        loWriter.Write(UserId)

        Return loMem.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        Dim loMem As New MemoryStream(pbData)
        Dim loReader As New BinaryReader(loMem, System.Text.Encoding.UTF8)

        UserId = loReader.ReadString

    End Sub

    Protected Overrides Function BuildMessageXML() As String

        Dim loXMLDoc As New XmlDocument
        Dim loXMLParentNode As XmlNode = loXMLDoc.CreateNode(XmlNodeType.Element, [MessageType].ToString(), "")

        loXMLDoc.AppendChild(loXMLParentNode)

        XMLUtil.SaveAttribute(loXMLParentNode, "UserId", UserId)

        Return loXMLParentNode.OuterXml

    End Function

End Class

''' <summary>
''' Same layout and behaviour as MsgSignalRDisconnection, differing only in MessageType.
''' </summary>
Public Class MsgSignalRHeartbeat
    Inherits Message

    Private Const mciMessageVersion As Short = 1

    Public UserId As String

    Public Sub New()

        MyBase.New(MessageType.SignalRHeartbeat, MessageCategory.Misc, mciMessageVersion)

    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)

        MyBase.new(MessageType.SignalRHeartbeat, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData)

    End Sub

    Protected Overrides Sub InitMessageData()

        UserId = ""

    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim loMem As New MemoryStream
        Dim loWriter As New BinaryWriter(loMem, System.Text.Encoding.UTF8)
        ' UserId must not be Nothing here, for the same reason as in the disconnection message.
        loWriter.Write(UserId)

        Return loMem.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        Dim loMem As New MemoryStream(pbData)
        Dim loReader As New BinaryReader(loMem, System.Text.Encoding.UTF8)

        UserId = loReader.ReadString

    End Sub

    Protected Overrides Function BuildMessageXML() As String

        Dim loXMLDoc As New XmlDocument
        Dim loXMLParentNode As XmlNode = loXMLDoc.CreateNode(XmlNodeType.Element, [MessageType].ToString(), "")

        loXMLDoc.AppendChild(loXMLParentNode)

        XMLUtil.SaveAttribute(loXMLParentNode, "UserId", UserId)

        Return loXMLParentNode.OuterXml

    End Function

End Class
