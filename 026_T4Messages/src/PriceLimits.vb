' Two message classes carry a market's upper and lower price limits. MsgMarketPriceLimits uses a
' fixed-width layout at version 5, with tick values, limit flags, a discarded Int64 slot and
' trailing Price? values; when parsing, it gates the later fields on MessageVersion.
' MsgMarketPriceLimitsD carries only the prices, time and Delayed in a compact layout written by
' the 7-bit helpers. It identifies the market either by MarketIdent or, when that is 0, by
' MarketID, and its conversion constructor builds one from a MsgMarketPriceLimits.
Imports System.IO
Imports System.Text

<Obsolete("Not needed when all clients are running 4.7.14", False)>
Public Class MsgMarketPriceLimits
    Inherits MsgMarketBase
    ''' <summary>
    ''' Current layout; ParseMessageBytes gates the fields after the placeholder on MessageVersion
    ''' &gt; 1 through &gt; 4.
    ''' </summary>
    Const mciMessageVersion As Short = 5
    Public HighTicks As Integer
    Public LowTicks As Integer
    Public HighPrice As Price?
    Public LowPrice As Price?
    Public HasHighLimit As Boolean
    Public HasLowLimit As Boolean
    Public Time As Date
    Public Delayed As Boolean

    '======================================================================================
    Public Sub New()
        MyBase.New(MessageType.MarketPriceLimits, MessageCategory.Depth, mciMessageVersion)
    End Sub

    '======================================================================================
    Public Sub New(piMessageVersion As Short, pbData() As Byte)
        MyBase.New(MessageType.MarketPriceLimits, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

    '======================================================================================
    Protected Overrides Sub InitMessageData()
    End Sub

    '======================================================================================
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim loStream As New MemoryStream
        Dim loWriter As New BinaryWriter(loStream, Encoding.UTF8)
        ' A length-prefixed string via BinaryWriter.Write(String), read back with ReadString.
        loWriter.Write(Message.IfNull(MarketID, ""))
        loWriter.Write(HighTicks)
        loWriter.Write(LowTicks)
        ' HasHighLimit and HasLowLimit use BinaryWriter.Write(Boolean) with ReadBoolean, while
        ' Delayed uses the WriteBoolean/ReadBoolean helpers; each pair must stay matched.
        loWriter.Write(HasHighLimit)
        ' The -2 slot sits between HasHighLimit and HasLowLimit; ParseMessageBytes reads it into
        ' liTicks and discards it.
        loWriter.Write(Convert.ToInt64(-2))
        loWriter.Write(HasLowLimit)
        loWriter.Write(Time.Ticks)
        WriteBoolean(loWriter, Delayed)
        WritePrice(loWriter, HighPrice)
        WritePrice(loWriter, LowPrice)
        Return loStream.ToArray
    End Function

    '======================================================================================
    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        Dim loStream As New MemoryStream(pbData)
        Dim loReader As New BinaryReader(loStream, Encoding.UTF8)
        MarketID = loReader.ReadString
        HighTicks = loReader.ReadInt32
        LowTicks = loReader.ReadInt32
        HasHighLimit = loReader.ReadBoolean
        Dim liTicks As Long = loReader.ReadInt64 ' dummy, obsolete
        ' Before version 2 there is a single limit flag, so HasLowLimit copies HasHighLimit.
        ' Version 3 adds Time (otherwise zero ticks), version 4 adds Delayed and version 5 adds
        ' the prices.
        If MessageVersion > 1 Then HasLowLimit = loReader.ReadBoolean Else HasLowLimit = HasHighLimit
        If MessageVersion > 2 Then Time = New Date(loReader.ReadInt64) Else Time = New Date(0)
        If MessageVersion > 3 Then Delayed = ReadBoolean(loReader) Else Delayed = False
        If MessageVersion > 4 Then
            HighPrice = ReadPrice(loReader)
            LowPrice = ReadPrice(loReader)
        Else
            ' Prices built from ticks always have a value. For example, version 4 data with
            ' LowTicks 0 gives LowPrice = New Price(0), not an empty Price?.
            HighPrice = New Price(HighTicks)
            LowPrice = New Price(LowTicks)
        End If
    End Sub

    '======================================================================================
    Protected Overrides Function BuildMessageXML() As String
        Dim loDoc As New System.Xml.XmlDocument()
        Dim loRoot As Xml.XmlNode
        loRoot = loDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        loDoc.AppendChild(loRoot)
        XMLUtil.SaveAttribute(loRoot, NameOf(MarketID), MarketID)
        XMLUtil.SaveAttribute(loRoot, NameOf(MarketIdent), MarketIdent)
        XMLUtil.SaveAttribute(loRoot, NameOf(HighTicks), HighTicks)
        XMLUtil.SaveAttribute(loRoot, NameOf(HighPrice), HighPrice)
        XMLUtil.SaveAttribute(loRoot, NameOf(LowTicks), LowTicks)
        XMLUtil.SaveAttribute(loRoot, NameOf(LowPrice), LowPrice)
        XMLUtil.SaveAttribute(loRoot, NameOf(HasHighLimit), HasHighLimit)
        XMLUtil.SaveAttribute(loRoot, NameOf(HasLowLimit), HasLowLimit)
        XMLUtil.SaveAttribute(loRoot, NameOf(Time), Time)
        XMLUtil.SaveAttribute(loRoot, NameOf(Delayed), Delayed)
        Return loRoot.OuterXml
    End Function

End Class

'======================================================================================
'======================================================================================
Public Class MsgMarketPriceLimitsD
    Inherits MsgMarketBase

    ''' <summary>
    ''' Only one layout exists, and ParseMessageBytes reads a fixed sequence with no MessageVersion
    ''' checks.
    ''' </summary>
    Const mciMessageVersion As Short = 1

    Public HighPrice As Price?
    Public LowPrice As Price?
    Public Time As Date
    Public Delayed As Boolean

    '======================================================================================
    Public Sub New()
        MyBase.New(MessageType.MarketPriceLimitsD, MessageCategory.Depth, mciMessageVersion)
    End Sub

    '======================================================================================
    Public Sub New(piMessageVersion As Short, pbData() As Byte)
        MyBase.New(MessageType.MarketPriceLimitsD, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

    '======================================================================================
    <Obsolete("Not needed when all servers are running 4.7.15")>
    Public Sub New(poMessage As MsgMarketPriceLimits)
        ' Uses this class's own current version. Only the market identity, the Price? values, Time
        ' and Delayed are copied; HighTicks, LowTicks, HasHighLimit and HasLowLimit have no
        ' counterpart here and are not carried over.
        MyBase.New(MessageType.MarketPriceLimitsD, MessageCategory.Depth, mciMessageVersion)
        TagDataCopyFrom(poMessage)
        MarketID = poMessage.MarketID
        MarketIdent = poMessage.MarketIdent
        HighPrice = poMessage.HighPrice
        LowPrice = poMessage.LowPrice
        Time = poMessage.Time
        Delayed = poMessage.Delayed
    End Sub

   '======================================================================================
    Protected Overrides Sub InitMessageData()
    End Sub

    '======================================================================================
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim loStream As New MemoryStream
        Dim loWriter As New BinaryWriter(loStream, Encoding.UTF8)
        ' MarketID follows only when MarketIdent is 0. For example, MarketIdent 42 puts Time
        ' straight after the identifier, while MarketIdent 0 places a short string holding
        ' MarketID in between.
        Write7BitInt(loWriter, MarketIdent)
        If MarketIdent = 0 Then WriteShortString(loWriter, MarketID)
        Write7BitDatetime(loWriter, Time)
        WriteBoolean(loWriter, Delayed)
        ' Prices go through Write7BitPriceN in the order high, then low, matching the
        ' Read7BitPriceN calls in ParseMessageBytes.
        Write7BitPriceN(loWriter, HighPrice)
        Write7BitPriceN(loWriter, LowPrice)
        Return loStream.ToArray
    End Function

    '======================================================================================
    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        Dim loStream As New MemoryStream(pbData)
        Dim loReader As New BinaryReader(loStream, Encoding.UTF8)
        MarketIdent = Read7BitInt(loReader)
        ' When MarketIdent is non-zero, MarketID is not read and is not assigned here.
        If MarketIdent = 0 Then MarketID = ReadShortString(loReader)
        Time = Read7BitDatetime(loReader)
        Delayed = ReadBoolean(loReader)
        HighPrice = Read7BitPriceN(loReader)
        LowPrice = Read7BitPriceN(loReader)
    End Sub

    '======================================================================================
    Protected Overrides Function BuildMessageXML() As String
        Dim loDoc As New System.Xml.XmlDocument()
        Dim loRoot As Xml.XmlNode
        loRoot = loDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        loDoc.AppendChild(loRoot)
        ' Both identifiers are saved whatever the payload carried, so MarketID appears with
        ' whatever value the object holds even when MarketIdent is non-zero.
        XMLUtil.SaveAttribute(loRoot, NameOf(MarketID), MarketID)
        XMLUtil.SaveAttribute(loRoot, NameOf(MarketIdent), MarketIdent)
        XMLUtil.SaveAttribute(loRoot, NameOf(HighPrice), HighPrice)
        XMLUtil.SaveAttribute(loRoot, NameOf(LowPrice), LowPrice)
        XMLUtil.SaveAttribute(loRoot, NameOf(Time), Time)
        XMLUtil.SaveAttribute(loRoot, NameOf(Delayed), Delayed)
        Return loRoot.OuterXml
    End Function
End Class
