' Message carrying a text notice, an importance flag, and the exchange and market it concerns.
' BuildMessageBytes writes text, importance, exchange ID and market ID with WriteShortString and
' WriteBoolean, and ParseMessageBytes reads the same sequence. BuildMessageXML renders the fields
' as attributes.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.IO
Imports System.Text

Public Class MsgRTDNotification : Inherits Message

    Private Const mciMessageVersion As Short = 1

    Private msText As String
    Private mbImportant As Boolean
    Private msExchangeID As String
    Private msMarketID As String
    Public Sub New()
        MyBase.New(MessageType.RTDNotification, MessageCategory.RTD, mciMessageVersion)
    End Sub
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.RTDNotification, MessageCategory.RTD, piMessageVersion, mciMessageVersion, pbData, True, True)
    End Sub

    ''' <summary>
    ''' The parameter order differs from the wire order, where text and importance come first.
    ''' </summary>
    Public Sub New(ByVal exchangeid As String, ByVal marketid As String, ByVal important As Boolean, ByVal text As String)
        MyBase.New(MessageType.RTDNotification, MessageCategory.RTD, mciMessageVersion)
        msExchangeID = exchangeid
        msMarketID = marketid
        mbImportant = important
        msText = text
    End Sub
    ''' <summary>
    ''' Every field starts as an empty string or False.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        msExchangeID = ""
        msMarketID = ""
        msText = ""
        mbImportant = False
    End Sub
    Public ReadOnly Property Text() As String
        Get
            Return msText
        End Get
    End Property
    Public ReadOnly Property Important() As Boolean
        Get
            Return mbImportant
        End Get
    End Property

    Public ReadOnly Property ExchangeID() As String
        Get
            Return msExchangeID
        End Get
    End Property

    Public ReadOnly Property MarketID() As String
        Get
            Return msMarketID
        End Get
    End Property

    ''' <summary>
    ''' Failures while writing are rethrown with the ToXML() text as the message and the original
    ''' exception inside, so the message contents travel with the error.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim ms As New MemoryStream()
        Dim bw As New BinaryWriter(ms, System.Text.Encoding.UTF8)
        Try


            WriteShortString(bw, msText)
            WriteBoolean(bw, mbImportant)
            WriteShortString(bw, ExchangeID)
            WriteShortString(bw, MarketID)
            Return ms.ToArray()
        Catch Ex As Exception
            Throw New Exception(ToXML(), Ex)
        End Try
    End Function
    ''' <summary>
    ''' Reads in exactly the order BuildMessageBytes writes. Reordering either side shifts every
    ''' later field, for example reading the importance flag from the first bytes of the exchange
    ''' ID.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim ms As New MemoryStream(pbData)
        Dim br As New BinaryReader(ms, System.Text.Encoding.UTF8)
        msText = ReadShortString(br)
        mbImportant = ReadBoolean(br)
        msExchangeID = ReadShortString(br)
        msMarketID = ReadShortString(br)
    End Sub
    ''' <summary>
    ''' If adding an attribute fails, an Exception child with the error text is appended, and the
    ''' element built so far is still returned.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim xmldoc As New Xml.XmlDocument
        Dim ohMessageNode As Xml.XmlNode = xmldoc.CreateNode(Xml.XmlNodeType.Element, MyBase.MessageType.ToString(), "")
        xmldoc.AppendChild(ohMessageNode)
        Try
            XMLUtil.SaveAttribute(ohMessageNode, "Text", Me.msText)
            XMLUtil.SaveAttribute(ohMessageNode, "Important", Me.mbImportant)
            XMLUtil.SaveAttribute(ohMessageNode, "ExchangeID", msExchangeID)
            XMLUtil.SaveAttribute(ohMessageNode, "ContractID", msMarketID)
        Catch Ex As Exception
            Dim ohItemNode As Xml.XmlNode = xmldoc.CreateNode(Xml.XmlNodeType.Element, "Exception", "")
            ohMessageNode.AppendChild(ohItemNode)
            XMLUtil.SaveAttribute(ohItemNode, "Exception", Ex.ToString())
        End Try
        Return ohMessageNode.OuterXml

    End Function

End Class
