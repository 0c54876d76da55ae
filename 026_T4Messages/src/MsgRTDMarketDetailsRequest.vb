' Defines the RTD request that names a market by MarketID, ExchangeID and ContractID. The binary
' form is three short strings written and read in one shared order, and the XML form lists the
' same three values as attributes.
Option Explicit On
Option Strict On
Imports System.Runtime.Serialization
Imports System.Xml

<DataContract>
Public Class MsgRTDMarketDetailsRequest
    Inherits MsgMarketBase

    Private Const mciMessageVersion As Short = 1

    Private msExchangeID As String
    Private msContractID As String

    Public Sub New()
        MyBase.New(MessageType.RTDMarketDetailsRequest, MessageCategory.RTD, mciMessageVersion)
    End Sub

    ''' <summary>
    ''' Rebuilds a received request: the caller's version and the raw data are handed to the base
    ''' constructor.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.RTDMarketDetailsRequest, MessageCategory.RTD, piMessageVersion, _
         mciMessageVersion, pbData, True, True)
    End Sub

    ''' <summary>
    ''' The argument order (ExchangeID, ContractID, MarketID) differs from the order used on the
    ''' wire, which puts MarketID first.
    ''' </summary>
    Public Sub New(ExchangeID As String, ContractID As String, MarketID As String)
        MyBase.New(MessageType.RTDMarketDetailsRequest, MessageCategory.RTD, mciMessageVersion)

        Me.MarketID = MarketID
        msExchangeID = ExchangeID
        msContractID = ContractID

    End Sub

    ''' <summary>
    ''' Sets all three identifiers to empty strings, so a default request always has text to write.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        MyBase.MarketID = ""
        msExchangeID = ""
        msContractID = ""
    End Sub

    <DataMember>
    Public ReadOnly Property ExchangeID() As String
        Get
            Return msExchangeID
        End Get
    End Property
    <DataMember>
    Public ReadOnly Property ContractID() As String
        Get
            Return msContractID
        End Get
    End Property

    ''' <summary>
    ''' Writes MarketID, ExchangeID and ContractID with WriteShortString; ParseMessageBytes reads
    ''' them with ReadShortString in the same order. Any failure is rethrown with the request's XML
    ''' as the message.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim objStream As IO.MemoryStream
        Dim objWriter As IO.BinaryWriter
        Dim abData() As Byte

        objStream = New IO.MemoryStream
        objWriter = New IO.BinaryWriter(objStream, System.Text.Encoding.UTF8)
        Try
            WriteShortString(objWriter, MarketID)
            WriteShortString(objWriter, msExchangeID)
            WriteShortString(objWriter, msContractID)
            abData = objStream.ToArray

        Catch ex As Exception
            Throw New Exception(ToXML, ex)
        End Try
        Return abData

    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim objStream As IO.MemoryStream
        Dim objReader As IO.BinaryReader

        objStream = New IO.MemoryStream(pbData)
        objReader = New IO.BinaryReader(objStream, System.Text.Encoding.UTF8)

        MarketID = ReadShortString(objReader)
        msExchangeID = ReadShortString(objReader)
        msContractID = ReadShortString(objReader)

    End Sub

    ''' <summary>
    ''' A failure while saving attributes becomes a child Exception element, so the root element is
    ''' still returned.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim oDoc As System.Xml.XmlDocument
        Dim oRoot As XmlNode
        Dim oChild As XmlNode

        oDoc = New System.Xml.XmlDocument
        oRoot = oDoc.CreateNode(System.Xml.XmlNodeType.Element, MessageType.ToString, "")
        oDoc.AppendChild(oRoot)
        Try
            XMLUtil.SaveAttribute(oRoot, "MarketID", MarketID)
            XMLUtil.SaveAttribute(oRoot, "ExchangeID", ExchangeID)
            XMLUtil.SaveAttribute(oRoot, "ContractID", ContractID)

        Catch ex As Exception
            oChild = oDoc.CreateNode(XmlNodeType.Element, "Exception", "")
            oRoot.AppendChild(oChild)
            XMLUtil.SaveAttribute(oChild, "Exception", ex.ToString)
        End Try

        Return oRoot.OuterXml
    End Function

End Class
