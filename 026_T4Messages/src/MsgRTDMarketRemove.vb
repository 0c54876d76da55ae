' Message that names one market, by exchange, contract and market ID, for removal in the RTD
' category. BuildMessageBytes writes the three IDs with WriteShortString in exchange, contract,
' market order, and ParseMessageBytes reads them back in that order. BuildMessageXML renders them
' as attributes.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.IO
Imports System.Text

Public Class MsgRTDMarketRemove : Inherits Message
    Private Const mciMessageVersion As Short = 1
    Private msMarketID As String
    Private msExchangeID As String
    Private msContractID As String

    Public Sub New()
        MyBase.New(MessageType.RTDMarketRemove, MessageCategory.RTD, mciMessageVersion)
    End Sub
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.RTDMarketRemove, MessageCategory.RTD, piMessageVersion, mciMessageVersion, pbData, True)
    End Sub
    ''' <summary>
    ''' Parameters arrive as exchange, contract, market, which is also the order on the wire.
    ''' </summary>
    Public Sub New(ByVal exchangeid As String, ByVal contractid As String, ByVal marketid As String)
        MyBase.New(MessageType.RTDMarketRemove, MessageCategory.RTD, mciMessageVersion)
        msMarketID = marketid
        msExchangeID = exchangeid
        msContractID = contractid

    End Sub
    ''' <summary>
    ''' Resets only the market ID after the base initialisation. Exchange and contract are not
    ''' touched here.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
        msMarketID = ""
    End Sub
    Public ReadOnly Property MarketID() As String
        Get
            Return msMarketID
        End Get
    End Property

    Public ReadOnly Property ExchangeID() As String
        Get
            Return msExchangeID
        End Get
    End Property

    Public ReadOnly Property ContractID() As String
        Get
            Return msContractID
        End Get
    End Property

    ''' <summary>
    ''' Any failure while writing is rethrown as a new Exception whose message is the ToXML() text,
    ''' with the original exception as InnerException, so the message contents travel with the
    ''' error.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim ms As New MemoryStream()
        Dim bw As New BinaryWriter(ms, System.Text.Encoding.UTF8)
        Try
            WriteShortString(bw, msExchangeID)
            WriteShortString(bw, msContractID)
            WriteShortString(bw, msMarketID)
            Return ms.ToArray()
        Catch ex As Exception
            Throw New Exception(ToXML(), ex)
        End Try
    End Function
    ''' <summary>
    ''' Must read in the same order BuildMessageBytes writes, or the IDs land in the wrong fields.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim ms As New MemoryStream(pbData)
        Dim br As New BinaryReader(ms, System.Text.Encoding.UTF8)
        msExchangeID = ReadShortString(br)
        msContractID = ReadShortString(br)
        msMarketID = ReadShortString(br)
    End Sub
    ''' <summary>
    ''' If an attribute cannot be written, an Exception child holding the error text is appended
    ''' instead, and an XML string is still returned.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim xmldoc As New Xml.XmlDocument
        Dim ohMessageNode As Xml.XmlNode = xmldoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString(), "")
        xmldoc.AppendChild(ohMessageNode)
        Try
            XMLUtil.SaveAttribute(ohMessageNode, "ExchangeID", ExchangeID)
            XMLUtil.SaveAttribute(ohMessageNode, "ContractID", ContractID)
            XMLUtil.SaveAttribute(ohMessageNode, "MarketID", MarketID)


        Catch Ex As Exception
            Dim ohItemNode As Xml.XmlNode = xmldoc.CreateNode(Xml.XmlNodeType.Element, "Exception", "")
            ohMessageNode.AppendChild(ohItemNode)
            XMLUtil.SaveAttribute(ohItemNode, "Exception", Ex.ToString())
        End Try
        Return ohMessageNode.OuterXml

    End Function
End Class
