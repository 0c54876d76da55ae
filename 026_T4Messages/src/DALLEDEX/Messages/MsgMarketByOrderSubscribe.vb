' Carries a request to start or stop market-by-order data for one market and converts it to and
' from bytes and XML. The byte layout is the market identity, then ExchangeID, ContractID and
' Group as short strings, then the DueToConnection and Subscribe flags. BuildMessageBytes and
' ParseMessageBytes must keep that order, because neither has any version-dependent fields.
Imports T4.Messages
Imports System.IO
Imports System.Text

Namespace Global.T4.Messages
Public Class MsgMarketByOrderSubscribe
    Inherits MsgMarketBase

#Region "Message Data"

    ''' <summary>
    ''' Only one layout exists, so ParseMessageBytes reads every field regardless of MessageVersion.
    ''' </summary>
    Private Const mciMessageVersion As Int16 = 1

    Public ExchangeID As String
    Public ContractID As String
    Public Group As String
    Public DueToConnection As Boolean
    Public Subscribe As Boolean

#End Region

#Region " Initialisation "

    Public Sub New()
        MyBase.New(MessageType.MarketByOrderSubscribe, MessageCategory.Depth, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData As Byte())
        MyBase.New(MessageType.MarketByOrderSubscribe, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

    ''' <summary>
    ''' Nothing is initialised here, so the string fields stay Nothing until the caller sets them.
    ''' </summary>
    Protected Overrides Sub InitMessageData()

    End Sub

#End Region

#Region " Message Parsing "

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim loStream As New MemoryStream
        Dim loWriter As New BinaryWriter(loStream, Encoding.UTF8)

        Write7BitInt(loWriter, MarketIdent)
        ' As in the other market messages, MarketID is written only when MarketIdent is 0.
        If MarketIdent = 0 Then WriteShortString(loWriter, MarketID)

        ' All three strings are always written after the market identity, even when MarketIdent
        ' already identifies the market.
        WriteShortString(loWriter, ExchangeID)
        WriteShortString(loWriter, ContractID)
        WriteShortString(loWriter, Group)
        WriteBoolean(loWriter, DueToConnection)
        WriteBoolean(loWriter, Subscribe)

        Return loStream.ToArray

    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        Dim loStream As New MemoryStream(pbData)
        Dim loReader As New BinaryReader(loStream, Encoding.UTF8)

        MarketIdent = Read7BitInt(loReader)
        If MarketIdent = 0 Then MarketID = ReadShortString(loReader)

        ExchangeID = ReadShortString(loReader)
        ContractID = ReadShortString(loReader)
        Group = ReadShortString(loReader)
        DueToConnection = ReadBoolean(loReader)
        Subscribe = ReadBoolean(loReader)

    End Sub

    Protected Overrides Function BuildMessageXML() As String

        Dim loDoc As New Xml.XmlDocument
        Dim loRoot As Xml.XmlNode = loDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        loDoc.AppendChild(loRoot)

        XMLUtil.SaveAttribute(loRoot, "MarketID", MarketID)
        XMLUtil.SaveAttribute(loRoot, "MarketIdent", MarketIdent)
        XMLUtil.SaveAttribute(loRoot, "ExchangeID", ExchangeID)
        XMLUtil.SaveAttribute(loRoot, "ContractID", ContractID)
        XMLUtil.SaveAttribute(loRoot, "Group", Group)
        XMLUtil.SaveAttribute(loRoot, "DueToConnection", DueToConnection)
        XMLUtil.SaveAttribute(loRoot, "Subscribe", Subscribe)

        Return loRoot.OuterXml

    End Function

#End Region

End Class
End Namespace
