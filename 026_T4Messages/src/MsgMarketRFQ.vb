' Carries one request-for-quote event for a market and converts it to bytes, parses it back from
' bytes, or renders it as a single XML element. BuildMessageBytes always writes the full layout
' for the current version (3). ParseMessageBytes reads the fields in the same order and uses
' MessageVersion to decide whether ContractID and Delayed are present. The write and read
' sequences must stay in step field for field, because any reordering shifts every later field
' when decoding.
Imports System.IO
Imports System.Text

Public Class MsgMarketRFQ
    Inherits MsgMarketBase

    ''' <summary>
    ''' Layout version written by the parameterless constructor; ParseMessageBytes tests
    ''' MessageVersion against 1 and 2 to handle shorter payloads.
    ''' </summary>
    Const mciMessageVersion As Short = 3
    Public BuySell As BuySell
    Public Volume As Integer
    Public RFQID As String
    Public ExchangeID As String
    Public ContractID As String
    Public Time As Date
    Public Delayed As Boolean

    '======================================================================================
    Public Sub New()
        MyBase.New(MessageType.MarketRFQ, MessageCategory.Depth, mciMessageVersion)
    End Sub

    '======================================================================================
    Public Sub New(piMessageVersion As Short, pbData() As Byte)
        ' Decoding constructor: passes both the payload's version and this class's current
        ' version, together with the raw bytes, to the base.
        MyBase.New(MessageType.MarketRFQ, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

    '======================================================================================
    Protected Overrides Sub InitMessageData()
        ' Only the strings are given values here; BuySell, Volume, Time and Delayed keep their
        ' type defaults (zero, zero, a zero-tick Date, False).
        MarketID = ""
        RFQID = ""
        ExchangeID = ""
        ContractID = ""
    End Sub

    '======================================================================================
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim loStream As New MemoryStream
        Dim loWriter As New BinaryWriter(loStream, Encoding.UTF8)
        WriteShortString(loWriter, MarketID)
        ' BuySell goes through WriteInt with IntSize.Byte and comes back through ReadInt with the
        ' same size; changing one side alone would shift every later field.
        WriteInt(loWriter, BuySell, IntSize.Byte)
        loWriter.Write(Volume)
        WriteShortString(loWriter, RFQID)
        WriteShortString(loWriter, ExchangeID)
        ' A fixed Int64 of -2 fills an eight-byte slot that ParseMessageBytes reads into liTicks
        ' and ignores; dropping it would misalign Time and everything after it.
        loWriter.Write(Convert.ToInt64(-2))
        ' Time round-trips as raw DateTime.Ticks, so its Kind is not kept; parsing rebuilds it
        ' with New Date(ticks).
        loWriter.Write(Time.Ticks)
        WriteShortString(loWriter, ContractID)
        WriteBoolean(loWriter, Delayed)
        Return loStream.ToArray
    End Function

    '======================================================================================
    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        Dim loStream As New MemoryStream(pbData)
        Dim loReader As New BinaryReader(loStream, Encoding.UTF8)
        MarketID = ReadShortString(loReader)
        BuySell = ReadInt(loReader, IntSize.Byte)
        Volume = loReader.ReadInt32
        RFQID = ReadShortString(loReader)
        ExchangeID = ReadShortString(loReader)
        Dim liTicks As Long = loReader.ReadInt64 ' dummy, obsolete
        Time = New Date(loReader.ReadInt64)
        ' Version 1 data ends after Time, version 2 adds ContractID and version 3 adds Delayed.
        ' For example, MessageVersion 2 reads ContractID, then sets Delayed to False without
        ' reading.
        If MessageVersion > 1 Then ContractID = ReadShortString(loReader) Else ContractID = ""
        If MessageVersion > 2 Then
            Delayed = ReadBoolean(loReader)
        Else
            Delayed = False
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
        XMLUtil.SaveAttribute(loRoot, NameOf(BuySell), BuySell.ToString)
        XMLUtil.SaveAttribute(loRoot, NameOf(Volume), Volume)
        XMLUtil.SaveAttribute(loRoot, NameOf(RFQID), RFQID)
        XMLUtil.SaveAttribute(loRoot, NameOf(ExchangeID), ExchangeID)
        XMLUtil.SaveAttribute(loRoot, NameOf(ContractID), ContractID)
        XMLUtil.SaveAttribute(loRoot, NameOf(Time), Time)
        XMLUtil.SaveAttribute(loRoot, NameOf(Delayed), Delayed)
        Return loRoot.OuterXml
    End Function

End Class
