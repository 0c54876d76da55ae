' Carries one MsgMarketSettlement record as a MarketSettlement2 message in the Depth category.
' BuildMessageBytes flattens the record into a fixed-order binary layout, ParseMessageBytes
' rebuilds a new record from that layout, and BuildMessageXML hands XML output to the record
' itself. The layout grows by version: each newer block is appended after the older ones. The
' parser reads a block only when the received MessageVersion is high enough, and otherwise fills
' in defaults. Encoding always produces the full current layout, so the write order and the read
' order must stay identical.
Imports System
Imports System.IO

Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Xml.Serialization

''' <summary>
''' Published IMARS Settlement price
''' </summary>
<Obsolete("Not needed when all clients are running 4.7.14")>
Public Class MsgMarketSettlement2
    Inherits MsgMarketBase

#Region "Constants"
    ''' <summary>
    ''' Layout version stamped on newly built messages, and the value the parser's MessageVersion
    ''' thresholds are measured against. Adding a field means appending it to BuildMessageBytes and
    ''' reading it in a new MessageVersion &gt; 9 branch in ParseMessageBytes.
    ''' </summary>
    Private Const mciMessageVersion As Short = 9
#End Region

#Region "Members"

    ''' <summary>
    ''' Record being carried. It must be assigned before encoding, because BuildMessageBytes
    ''' dereferences it on every field. ParseMessageBytes replaces it with a new instance.
    ''' </summary>
    Public Settlement As MsgMarketSettlement

#End Region

#Region "Constructor"
    Public Sub New()
        MyBase.New(MessageType.MarketSettlement2, MessageCategory.Depth, mciMessageVersion)
    End Sub

    ''' <summary>
    ''' Decoding constructor: the received version and raw payload go to the base class together
    ''' with the current version, so the parser can compare them.
    ''' </summary>
    Public Sub New(piMessageVersion As Short, pbData() As Byte)
        MyBase.New(MessageType.MarketSettlement2, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

    ''' <summary>
    ''' The market identifier is stored on the message itself, because the encoder writes
    ''' MarketIdent from the message rather than from the record.
    ''' </summary>
    Public Sub New(piMarketIdent As Integer, poSettlement As MsgMarketSettlement)
        MyBase.New(MessageType.MarketSettlement2, MessageCategory.Depth, mciMessageVersion)

        MarketIdent = piMarketIdent
        Settlement = poSettlement
    End Sub

#End Region

#Region "Message Decode/Encode"

    ''' <summary>
    ''' Sets message tag data to default values
    ''' </summary>
    Protected Overrides Sub InitMessageData()
    End Sub

    ''' <summary>
    ''' Encodes message data into message tags
    ''' </summary>
    ''' <returns>Byte array containing message data</returns>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim loMemStream As MemoryStream
        Dim loBinWriter As BinaryWriter
        Dim lbMessageData As Byte()

        'Create binary writer
        loMemStream = New MemoryStream
        ' The UTF8 encoding applies to any text this writer emits, including ExchangeID through
        ' Message.WriteShortString.
        loBinWriter = New BinaryWriter(loMemStream, System.Text.Encoding.UTF8)

        'Add tags to stream
        loBinWriter.Write(MarketIdent)

        ' Together with the MarketIdent written just before, these fields up to
        ' SettlementTradeDate form the version 1 block. Each later group below matches one
        ' MessageVersion threshold in ParseMessageBytes, in the same order.
        loBinWriter.Write(Settlement.SettlementTicks)
        loBinWriter.Write(Settlement.SettlementTime.Ticks)
        ' Fixed Int64 filler that readers skip with ReadInt64, so the offsets of every later field
        ' stay where older readers expect them.
        loBinWriter.Write(Convert.ToInt64(-2)) 'Date  - replaced by separate tag, kept place for tag order
        Message.WriteShortString(loBinWriter, Settlement.ExchangeID)
        loBinWriter.Write(Settlement.SettlementTradeDate.Ticks)

        'New stuff.
        loBinWriter.Write(Settlement.SettlementHeldTicks)
        ' Version 3 block (OpenInterest, ClearedVolume), followed by the version 4 VWATicks value.
        loBinWriter.Write(Settlement.OpenInterest)
        loBinWriter.Write(Settlement.ClearedVolume)
        loBinWriter.Write(Settlement.VWATicks)
        ' Version 5 block: five values, ending with VWAPTime. The reader takes them in exactly
        ' this order.
        loBinWriter.Write(Settlement.OpenInterestTime.Ticks)
        loBinWriter.Write(Settlement.PrevOpenInterest)
        loBinWriter.Write(Settlement.PrevOpenInterestTime.Ticks)

        loBinWriter.Write(Settlement.ClearedVolumeTime.Ticks)
        loBinWriter.Write(Settlement.VWAPTime.Ticks)
        loBinWriter.Write(Settlement.ImpliedTime.Ticks)
        ' The implied tick pair is written only when ImpliedTime is after tick zero, and the
        ' reader applies the same test to the time it has just read. For example, ImpliedTime =
        ' DateTime(0) writes 8 bytes for the time and skips the 4 + 4 bytes of ticks.
        If Settlement.ImpliedTime.Ticks > 0 Then
            loBinWriter.Write(Settlement.ImpliedTicks)
            loBinWriter.Write(Settlement.ImpliedHeldTicks)
        End If

        ' Version 7 field.
        Message.WriteBoolean(loBinWriter, Settlement.Delayed)
        ' Version 8 block of six trade dates and times.
        loBinWriter.Write(Settlement.SettlementHeldTradeDate.Ticks)
        loBinWriter.Write(Settlement.SettlementHeldTime.Ticks)
        loBinWriter.Write(Settlement.OpenInterestTradeDate.Ticks)
        loBinWriter.Write(Settlement.PrevOpenInterestTradeDate.Ticks)
        loBinWriter.Write(Settlement.ClearedVolumeTradeDate.Ticks)
        loBinWriter.Write(Settlement.VWAPTradeDate.Ticks)
        ' Version 9 block: full Price values, read back with Message.ReadPrice in the same order.
        Message.WritePrice(loBinWriter, Settlement.SettlementPrice)
        Message.WritePrice(loBinWriter, Settlement.SettlementHeldPrice)
        Message.WritePrice(loBinWriter, Settlement.VWAPrice)
        Message.WritePrice(loBinWriter, Settlement.ImpliedPrice)
        Message.WritePrice(loBinWriter, Settlement.ImpliedHeldPrice)

        'Trim to actual length
        lbMessageData = loMemStream.ToArray

        Return lbMessageData
    End Function

    ''' <summary>
    ''' Decodes message data from message bytes
    ''' </summary>
    ''' <param name="pbData">The message data. Does not include message header</param>
    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        Dim loMemStream As MemoryStream
        Dim loBinReader As BinaryReader

        'Create binary reader
        loMemStream = New MemoryStream(pbData)
        loBinReader = New BinaryReader(loMemStream, System.Text.Encoding.UTF8)

        ' A new record on every parse, so values from an earlier decode of this message never
        ' carry over.
        Settlement = New MsgMarketSettlement

        MarketIdent = loBinReader.ReadInt32
        ' Copies the identifier into the record so that it matches the message's own MarketIdent.
        Settlement.MarketIdent = MarketIdent
        Settlement.SettlementTicks = loBinReader.ReadInt32
        Settlement.SettlementTime = New DateTime(loBinReader.ReadInt64)
        ' Reads and discards the filler Int64 written by the encoder.
        loBinReader.ReadInt64()                             'Date, replaced by separate tag, kept to mainatin place for tag order
        Settlement.ExchangeID = Message.ReadShortString(loBinReader)
        Settlement.SettlementTradeDate = New DateTime(loBinReader.ReadInt64)

        ' Version 1 senders have no held value, so the held ticks fall back to the settlement
        ' ticks. For example, SettlementTicks 12345 gives SettlementHeldTicks 12345.
        If MessageVersion > 1 Then
            Settlement.SettlementHeldTicks = loBinReader.ReadInt32
        Else
            Settlement.SettlementHeldTicks = Settlement.SettlementTicks
        End If
        If MessageVersion > 2 Then
            Settlement.OpenInterest = loBinReader.ReadInt32
            Settlement.ClearedVolume = loBinReader.ReadInt32
        Else
            ' Senders older than version 3 get -1 for both counts, the same defaults
            ' MsgMarketSettlementD.InitMessageData uses.
            Settlement.OpenInterest = -1
            Settlement.ClearedVolume = -1
        End If
        If MessageVersion > 3 Then
            Settlement.VWATicks = loBinReader.ReadInt32
        Else
            Settlement.VWATicks = 0
        End If

        If MessageVersion > 4 Then
            Settlement.OpenInterestTime = New DateTime(loBinReader.ReadInt64)
            Settlement.PrevOpenInterest = loBinReader.ReadInt32
            Settlement.PrevOpenInterestTime = New DateTime(loBinReader.ReadInt64)
            Settlement.ClearedVolumeTime = New DateTime(loBinReader.ReadInt64)
            Settlement.VWAPTime = New DateTime(loBinReader.ReadInt64)
        Else
            ' Tick zero is used for every missing time, matching the Ticks > 0 checks used
            ' elsewhere for implied data.
            Settlement.OpenInterestTime = New DateTime(0)
            Settlement.PrevOpenInterest = -1
            Settlement.PrevOpenInterestTime = New DateTime(0)
            Settlement.ClearedVolumeTime = New DateTime(0)
            Settlement.VWAPTime = New DateTime(0)
        End If

        If MessageVersion > 5 Then
            Settlement.ImpliedTime = New DateTime(loBinReader.ReadInt64)
            ' Same test the encoder used: the tick pair is present only after a positive implied
            ' time.
            If Settlement.ImpliedTime.Ticks > 0 Then
                Settlement.ImpliedTicks = loBinReader.ReadInt32
                Settlement.ImpliedHeldTicks = loBinReader.ReadInt32
            End If
        Else
            Settlement.ImpliedTicks = 0
            Settlement.ImpliedHeldTicks = 0
            Settlement.ImpliedTime = New DateTime(0)
        End If

        If MessageVersion > 6 Then
            Settlement.Delayed = Message.ReadBoolean(loBinReader)
        Else
            Settlement.Delayed = False
        End If

        ' This block has no Else branch, so for versions 1 to 7 the six dates keep whatever the
        ' new record starts with.
        If MessageVersion > 7 Then
            Settlement.SettlementHeldTradeDate = New DateTime(loBinReader.ReadInt64)
            Settlement.SettlementHeldTime = New DateTime(loBinReader.ReadInt64)
            Settlement.OpenInterestTradeDate = New DateTime(loBinReader.ReadInt64)
            Settlement.PrevOpenInterestTradeDate = New DateTime(loBinReader.ReadInt64)
            Settlement.ClearedVolumeTradeDate = New DateTime(loBinReader.ReadInt64)
            Settlement.VWAPTradeDate = New DateTime(loBinReader.ReadInt64)
        End If

        ' For versions below 9, prices are rebuilt from tick values already decoded or defaulted
        ' above, so this block must stay last. For example, a version 8 message with
        ' SettlementTicks 12345 yields New Price(12345).
        If MessageVersion > 8 Then
            Settlement.SettlementPrice = Message.ReadPrice(loBinReader)
            Settlement.SettlementHeldPrice = Message.ReadPrice(loBinReader)
            Settlement.VWAPrice = Message.ReadPrice(loBinReader)
            Settlement.ImpliedPrice = Message.ReadPrice(loBinReader)
            Settlement.ImpliedHeldPrice = Message.ReadPrice(loBinReader)
        Else
            Settlement.SettlementPrice = New Price(Settlement.SettlementTicks)
            Settlement.SettlementHeldPrice = New Price(Settlement.SettlementHeldTicks)
            Settlement.VWAPrice = New Price(Settlement.VWATicks)
            Settlement.ImpliedPrice = New Price(Settlement.ImpliedTicks)
            Settlement.ImpliedHeldPrice = New Price(Settlement.ImpliedHeldTicks)
        End If
    End Sub

    ''' <summary>
    ''' Builds the message xml string
    ''' </summary>
    ''' <returns>The xml string</returns>
    Protected Overrides Function BuildMessageXML() As String
        ' The XML comes entirely from the record's ToXML, so Settlement must be set first.
        BuildMessageXML = Settlement.ToXML
    End Function

#End Region

End Class
