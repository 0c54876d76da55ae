#Region "Includes"
Imports System.IO

#End Region

''' <summary>
''' This messagetype will be used to flow information regarding settlement points for ASIAN instrument. 
''' Please note that these settlement points will not be based on any normal orderbook evolution.
''' </summary>
<System.CLSCompliant(False)> _
<LMESource.LMESourceMessageTypeAttribute(361, T4.Messages.MessageType.LMESourceAsianReference)> _
Public Class MsgLMESourceAsianReference
    Inherits MsgLMESource

#Region "Constants"

#End Region

#Region "Member Variables"

    ''' <summary>
    ''' Is used in case fallback-feed is active. Then clients must fallback to Tradeweb data.
    ''' </summary>
    Public MDSource As String

    ''' <summary>
    ''' The timestamp is based on LME Matching Engine timings.
    ''' </summary>
    Public TimeStamp As String   'Date

    ''' <summary>
    ''' The official LME Code of the contract
    ''' </summary>
    Public ContractID As String          ' Int128

    ''' <summary>
    ''' Contains the (calculated) Settlement Value at TimeStamp
    ''' </summary>
    Public CalculatedPrice As Int64

    ''' <summary>
    ''' Value Domain 0=Auction 1=Asian 2=Adjusted Asian
    ''' </summary>
    Public PriceType As Byte

    ''' <summary>
    ''' The total traded Volume within the business day, without any Circuit Breaks
    ''' </summary>
    Public NumberOfLots As Int64
#End Region

#Region "Constructors"

    Public Sub New()
        MyBase.New(MessageType.LMESourceAsianReference, MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.LMESourceAsianReference, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Numeric fields keep their default of zero until set or parsed.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        Me.MDSource = ""
        Me.TimeStamp = ""
        Me.ContractID = ""
    End Sub

    ''' <summary>
    ''' Layout is a 2-byte MDSource, 23-character TimeStamp text, 128-character ContractID text,
    ''' CalculatedPrice, a 1-byte PriceType and NumberOfLots: 2 + 23 + 128 + 8 + 1 + 8 = 170
    ''' bytes.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim loMSWriter As MemoryStream = New MemoryStream
        Dim loWriter As BinaryWriter = New BinaryWriter(loMSWriter)

        MsgLMESource.WriteLMEString(Me.MDSource, 2, loWriter)
        MsgLMESource.WriteLMEString(Me.TimeStamp, 23, loWriter)
        MsgLMESource.WriteLMEString(Me.ContractID, 128, loWriter)
        MsgLMESource.WriteLMEInt64(Me.CalculatedPrice, loWriter)
        MsgLMESource.WriteLMEByte(Me.PriceType, loWriter)
        MsgLMESource.WriteLMEInt64(Me.NumberOfLots, loWriter)

        Return loMSWriter.ToArray()

    End Function

    ''' <summary>
    ''' Does not call InitMessageData, because every field is overwritten here in the order
    ''' BuildMessageBytes writes them.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim loRdr As BinaryReader
        Dim loMs As MemoryStream

        loMs = New MemoryStream(pbData)
        loRdr = New BinaryReader(loMs)

        Me.MDSource = MsgLMESource.ReadLMEString(loRdr, 2)
        ' TimeStamp stays as trimmed text; no date parsing is done.
        Me.TimeStamp = MsgLMESource.ReadLMEString(loRdr, 23)
        ' ContractID is read as 128 bytes of text and kept as a string.
        Me.ContractID = MsgLMESource.ReadLMEString(loRdr, 128)
        Me.CalculatedPrice = MsgLMESource.ReadLMEInt64(loRdr)
        Me.PriceType = MsgLMESource.ReadLMEByte(loRdr)
        Me.NumberOfLots = MsgLMESource.ReadLMEInt64(loRdr)

        loRdr.Close()
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim loDoc As Xml.XmlDocument

        'Create the root node
        loDoc = New Xml.XmlDocument
        Dim loMain As Xml.XmlNode = loDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString(), "")
        loDoc.AppendChild(loMain)

        'Save the attributes from the message
        If Me.SeqNum > 0 Then XMLUtil.SaveAttribute(loMain, "SeqNum", Me.SeqNum.ToString)
        ' SeqNum appears only when non-zero; the remaining attributes are always written.
        XMLUtil.SaveAttribute(loMain, "MDSource", Me.MDSource)
        XMLUtil.SaveAttribute(loMain, "TimeStamp", Me.TimeStamp)
        XMLUtil.SaveAttribute(loMain, "ContractID", Me.ContractID)
        XMLUtil.SaveAttribute(loMain, "CalculatedPrice", Me.CalculatedPrice)
        XMLUtil.SaveAttribute(loMain, "PriceType", Me.PriceType)
        XMLUtil.SaveAttribute(loMain, "NumberOfLots", Me.NumberOfLots)

        Return loMain.OuterXml

    End Function

#End Region

#Region "Properties"

#End Region

End Class
