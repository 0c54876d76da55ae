' Defines the RTD reply to a market-details request: ExchangeID, ContractID, MarketID and a Text
' value. It inherits Message rather than MsgMarketBase, so MarketID is a private field of this
' class instead of a base member. The four strings travel as short strings in one order shared by
' BuildMessageBytes and ParseMessageBytes, and BuildMessageXML emits them as attributes.
Option Explicit On
Option Strict On
Imports System.Xml

Public Class MsgRTDMarketDetailsResponse
    Inherits Message

    Private Const mciMessageVersion As Short = 1

    Private msExchangeID As String
    Private msContractID As String
    Private msMarketID As String
    Private msText As String

    Public Sub New()
        MyBase.New(MessageType.RTDMarketDetailsResponse, MessageCategory.RTD, mciMessageVersion)
    End Sub

    ''' <summary>
    ''' Rebuilds a received reply; unlike the request, the last base argument here is False.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.RTDMarketDetailsResponse, MessageCategory.RTD, piMessageVersion, _
         mciMessageVersion, pbData, True, False)
    End Sub

    ''' <summary>
    ''' Stores the four values as given; Text is the free-form part of the reply.
    ''' </summary>
    Public Sub New(ExchangeID As String, ContractID As String, MarketID As String, Text As String)
        MyBase.New(MessageType.RTDMarketDetailsResponse, MessageCategory.RTD, mciMessageVersion)

        msExchangeID = ExchangeID
        msContractID = ContractID
        msMarketID = MarketID
        msText = Text
    End Sub

    ''' <summary>
    ''' The base initialisation runs first, then the four strings are set to empty.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()

        msExchangeID = ""
        msContractID = ""
        msMarketID = ""
        msText = ""
    End Sub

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

    Public ReadOnly Property MarketID() As String
        Get
            Return msMarketID
        End Get
    End Property

    Public ReadOnly Property Text() As String
        Get
            Return msText
        End Get
    End Property

    ''' <summary>
    ''' Order on the wire is ExchangeID, ContractID, MarketID, Text; ParseMessageBytes must read in
    ''' exactly this order. A failure is rethrown with the reply's XML as its message.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim objStream As IO.MemoryStream
        Dim objWriter As IO.BinaryWriter
        Dim abData() As Byte

        objStream = New IO.MemoryStream
        objWriter = New IO.BinaryWriter(objStream, System.Text.Encoding.UTF8)
        Try
            WriteShortString(objWriter, msExchangeID)
            WriteShortString(objWriter, msContractID)
            WriteShortString(objWriter, msMarketID)
            WriteShortString(objWriter, msText)
            abData = objStream.ToArray

        Catch ex As Exception
            Throw New Exception(ToXML, ex)
        End Try
        Return abData

    End Function

    ''' <summary>
    ''' Reads the four short strings back in the order BuildMessageBytes wrote them.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim objStream As IO.MemoryStream
        Dim objReader As IO.BinaryReader

        objStream = New IO.MemoryStream(pbData)
        objReader = New IO.BinaryReader(objStream, System.Text.Encoding.UTF8)

        msExchangeID = ReadShortString(objReader)
        msContractID = ReadShortString(objReader)
        msMarketID = ReadShortString(objReader)
        msText = ReadShortString(objReader)

    End Sub

    ''' <summary>
    ''' Errors while saving attributes are captured in a child Exception element instead of being
    ''' thrown.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim oDoc As System.Xml.XmlDocument
        Dim oRoot As XmlNode
        Dim oChild As XmlNode

        oDoc = New System.Xml.XmlDocument
        oRoot = oDoc.CreateNode(System.Xml.XmlNodeType.Element, MessageType.ToString, "")
        oDoc.AppendChild(oRoot)
        Try
            XMLUtil.SaveAttribute(oRoot, "ExchangeID", ExchangeID)
            XMLUtil.SaveAttribute(oRoot, "ContractID", ContractID)
            XMLUtil.SaveAttribute(oRoot, "MarketID", MarketID)
            XMLUtil.SaveAttribute(oRoot, "Text", msText)

        Catch ex As Exception
            oChild = oDoc.CreateNode(XmlNodeType.Element, "Exception", "")
            oRoot.AppendChild(oChild)
            XMLUtil.SaveAttribute(oChild, "Exception", ex.ToString)
        End Try

        Return oRoot.OuterXml
    End Function

End Class
