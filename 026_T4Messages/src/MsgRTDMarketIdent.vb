' Maps a market's ExchangeID, ContractID and MarketID to its integer MarketIdent as an RTD
' message. The binary form is three length-prefixed strings followed by an Int32, written and read
' in the same order, and the XML form lists the same four values.
Option Explicit On
Option Strict On
Imports System.Runtime.Serialization
Imports System.Xml

<DataContract()>
Public Class MsgRTDMarketIdent
    Inherits MsgMarketBase

    Private Const mciMessageVersion As Short = 1

    ''' <summary>
    ''' Auto-implemented and freely settable, unlike the read-only properties of the other messages
    ''' in this group.
    ''' </summary>
    <DataMember>
    Public Property ExchangeID() As String

    <DataMember>
    Public Property ContractID() As String


    Public Sub New()
        MyBase.New(MessageType.RTDMarketIdent, MessageCategory.RTD, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.RTDMarketIdent, MessageCategory.RTD, piMessageVersion, _
         mciMessageVersion, pbData, True, False)
    End Sub

    ''' <summary>
    ''' Nothing is initialised here, so ExchangeID and ContractID start as Nothing;
    ''' BuildMessageBytes passes each string through IfNull with an empty-string fallback before
    ''' writing it.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
    End Sub

    ''' <summary>
    ''' Order is ExchangeID, ContractID, MarketID, then MarketIdent as a fixed four-byte Int32;
    ''' ParseMessageBytes reads the same sequence with ReadString and ReadInt32.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim objStream As IO.MemoryStream
        Dim objWriter As IO.BinaryWriter

        objStream = New IO.MemoryStream
        objWriter = New IO.BinaryWriter(objStream, System.Text.Encoding.UTF8)

        objWriter.Write(IfNull(ExchangeID, ""))
        objWriter.Write(IfNull(ContractID, ""))
        objWriter.Write(IfNull(MarketID, ""))
        objWriter.Write(MarketIdent)

        Return objStream.ToArray

    End Function

    ''' <summary>
    ''' Reads the three strings and the Int32 back in writing order and assigns them to the
    ''' properties and base members.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim objStream As IO.MemoryStream
        Dim objReader As IO.BinaryReader


        objStream = New IO.MemoryStream(pbData)
        objReader = New IO.BinaryReader(objStream, System.Text.Encoding.UTF8)
        ExchangeID = objReader.ReadString
        ContractID = objReader.ReadString
        MarketID = objReader.ReadString
        MarketIdent = objReader.ReadInt32

    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oDoc As System.Xml.XmlDocument = New System.Xml.XmlDocument
        Dim oRoot As XmlNode = oDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        oDoc.AppendChild(oRoot)

        XMLUtil.SaveAttribute(oRoot, "ExchangeID", ExchangeID)
        XMLUtil.SaveAttribute(oRoot, "ContractID", ContractID)
        XMLUtil.SaveAttribute(oRoot, "MarketID", MarketID)
        XMLUtil.SaveAttribute(oRoot, "MarketIdent", MarketIdent.ToString)

        Return oRoot.OuterXml
    End Function

End Class
