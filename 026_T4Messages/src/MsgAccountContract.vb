' Carries one account's settings for one contract as a versioned binary message that can also be
' rendered as XML. The settings are an enable flag, clip-size, position, margin and pit-trade
' limits with strategy counterparts, expiry blocking, price banding and margin flags.
' BuildMessageBytes writes every field in a fixed order, and ParseMessageBytes reads them back in
' that order. Later fields are read only when the incoming MessageVersion is high enough;
' otherwise a default is assigned. Assign merges an incoming message into a stored one according
' to the incoming EditMargin flag.
Imports System.IO
Imports System.Xml
Imports T4.Serialization
Imports System.Text

Public Class MsgAccountContract
    Inherits Message
    ''' <summary>
    ''' Version stamped on outgoing messages. In ParseMessageBytes, the field gated by
    ''' MessageVersion &gt; n first appears in version n+1 data, so a new trailing field needs this
    ''' value raised and a matching gate added.
    ''' </summary>
    Private Const mciMessageVersion As Int16 = 8

    Public AccountID As String
    Public ExchangeID As String
    Public ContractID As String
    Public Enabled As Boolean
    Public MaxClipSize As Int32
    Public StrategyMaxClipSize As Int32
    Public MaxPosition As Int32
    Public StrategyMaxPosition As Int32
    Public Margin As Double
    Public StrategyMargin As Double
    Public TotalPitTrades As Int32
    Public StrategyTotalPitTrades As Int32
    Public MaxContractMargin As Double
    Public MaxContractDayMargin As Double
    Public BlockExpiring As Int32
    Public EditMargin As Boolean
    Public PriceBanding As Integer
    Public FixedMargin As Boolean

    Public Sub New()
        MyBase.New(MessageType.AccountContract, MessageCategory.Account, MsgAccountContract.mciMessageVersion)
    End Sub

    Public Sub New(piMessageVersion As Int16, pbData() As Byte)
        MyBase.New(MessageType.AccountContract, MessageCategory.Account, piMessageVersion, MsgAccountContract.mciMessageVersion, pbData, True)
    End Sub

    Protected Overrides Sub InitMessageData()
        AccountID = ""
        ExchangeID = ""
        ContractID = ""
    End Sub

    ''' <summary>
    ''' Strings go out as length-prefixed UTF-8, with null written as empty; Booleans take one byte,
    ''' Int32 four bytes and Double eight. Nothing marks field boundaries, so this order must match
    ''' ParseMessageBytes exactly.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim loMS As New MemoryStream
        Dim loBinaryWriter As New BinaryWriter(loMS, System.Text.Encoding.UTF8)

        loBinaryWriter.Write(IfNull(AccountID, ""))
        loBinaryWriter.Write(IfNull(ExchangeID, ""))
        loBinaryWriter.Write(IfNull(ContractID, ""))
        loBinaryWriter.Write(Enabled)
        loBinaryWriter.Write(MaxClipSize)
        loBinaryWriter.Write(StrategyMaxClipSize)
        loBinaryWriter.Write(MaxPosition)
        loBinaryWriter.Write(StrategyMaxPosition)
        loBinaryWriter.Write(Margin)
        loBinaryWriter.Write(StrategyMargin)
        loBinaryWriter.Write(TotalPitTrades)
        loBinaryWriter.Write(StrategyTotalPitTrades)
        loBinaryWriter.Write(MaxContractMargin)
        ' The rest follows the version gates in ParseMessageBytes, 3 through 8, which is why
        ' MaxContractDayMargin comes after EditMargin rather than next to MaxContractMargin.
        WriteInt(loBinaryWriter, BlockExpiring, Message.IntSize.Short)
        WriteBoolean(loBinaryWriter, EditMargin)
        loBinaryWriter.Write(MaxContractDayMargin)
        loBinaryWriter.Write(PriceBanding)
        WriteBoolean(loBinaryWriter, FixedMargin)
        Return loMS.ToArray

    End Function

    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)

        Dim loMS As New MemoryStream(pbData)
        Dim loReader As New BinaryReader(loMS, System.Text.Encoding.UTF8)

        ' AccountID is upper-cased on read, so "abc1" is held as "ABC1"; the other IDs keep their
        ' case.
        AccountID = UCase(loReader.ReadString)
        ExchangeID = loReader.ReadString
        ContractID = loReader.ReadString
        Enabled = loReader.ReadBoolean
        MaxClipSize = loReader.ReadInt32()
        StrategyMaxClipSize = loReader.ReadInt32()
        MaxPosition = loReader.ReadInt32()
        StrategyMaxPosition = loReader.ReadInt32()
        Margin = loReader.ReadDouble
        StrategyMargin = loReader.ReadDouble
        ' Version 1 payloads stop after StrategyMargin, and the pit-trade counts then get no
        ' default here.
        If MessageVersion > 1 Then
            TotalPitTrades = loReader.ReadInt32()
            StrategyTotalPitTrades = loReader.ReadInt32()
        End If
        ' Each gate reads its field from newer data and otherwise assigns a fixed default. For
        ' example, a version 5 payload supplies EditMargin from the stream but gets
        ' MaxContractDayMargin = -1, PriceBanding = -1 and FixedMargin = False.
        If MessageVersion > 2 Then
            MaxContractMargin = loReader.ReadDouble
        Else
            MaxContractMargin = -1
        End If
        If MessageVersion > 3 Then
            BlockExpiring = ReadInt(loReader, Message.IntSize.Short)
        Else
            BlockExpiring = 0
        End If
        ' Defaulting to True means Assign treats a message from a pre-version-5 sender as a full
        ' replacement.
        If MessageVersion > 4 Then
            EditMargin = ReadBoolean(loReader)
        Else
            EditMargin = True 'for backward compatibility
        End If
        If MessageVersion > 5 Then
            MaxContractDayMargin = loReader.ReadDouble
        Else
            MaxContractDayMargin = -1
        End If
        If MessageVersion > 6 Then
            PriceBanding = loReader.ReadInt32()
        Else
            PriceBanding = -1
        End If
        If MessageVersion > 7 Then
            FixedMargin = ReadBoolean(loReader)
        Else
            FixedMargin = False
        End If

    End Sub

    ''' <summary>
    ''' Attribute order here differs from the binary layout and has no effect on parsing; the
    ''' element is named after the MessageType value, and only its outer XML is returned.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String

        Dim loXMLDoc As New XmlDocument
        Dim loElement As XmlNode = loXMLDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        loXMLDoc.AppendChild(loElement)

        SaveAttribute(loElement, "AccountID", AccountID)
        SaveAttribute(loElement, "ExchangeID", ExchangeID)
        SaveAttribute(loElement, "ContractID", ContractID)
        SaveAttribute(loElement, "MaxClipSize", MaxClipSize)
        SaveAttribute(loElement, "StrategyMaxClipSize", StrategyMaxClipSize)
        SaveAttribute(loElement, "MaxPosition", MaxPosition)
        SaveAttribute(loElement, "StrategyMaxPosition", StrategyMaxPosition)
        SaveAttribute(loElement, "Margin", Margin)
        SaveAttribute(loElement, "StrategyMargin", StrategyMargin)
        SaveAttribute(loElement, "Enabled", Enabled)
        SaveAttribute(loElement, "TotalPitTrades", TotalPitTrades)
        SaveAttribute(loElement, "StrategyTotalPitTrades", StrategyTotalPitTrades)
        SaveAttribute(loElement, "MaxContractMargin", MaxContractMargin)
        SaveAttribute(loElement, "MaxContractDayMargin", MaxContractDayMargin)
        SaveAttribute(loElement, "BlockExpiring", BlockExpiring)
        SaveAttribute(loElement, "EditMargin", EditMargin)
        SaveAttribute(loElement, "PriceBanding", PriceBanding)
        SaveAttribute(loElement, "FixedMargin", FixedMargin)

        Return loElement.OuterXml

    End Function

    ''' <summary>
    ''' With EditMargin set, poNew is returned unchanged. Otherwise poExisting is updated in place
    ''' and returned, taking every field from poNew except AccountID, Margin, StrategyMargin,
    ''' EditMargin and FixedMargin, which keep their stored values. A null poNew, or a null
    ''' poExisting in that second case, throws NullReferenceException.
    ''' </summary>
    Public Shared Function Assign(poNew As MsgAccountContract, poExisting As MsgAccountContract) As MsgAccountContract
        If poNew.EditMargin Then
            Return poNew
        Else
            With poExisting
                .ExchangeID = poNew.ExchangeID
                .ContractID = poNew.ContractID
                .MaxClipSize = poNew.MaxClipSize
                .StrategyMaxClipSize = poNew.StrategyMaxClipSize
                .MaxPosition = poNew.MaxPosition
                .StrategyMaxPosition = poNew.StrategyMaxPosition
                .Enabled = poNew.Enabled
                .TotalPitTrades = poNew.TotalPitTrades
                .StrategyTotalPitTrades = poNew.StrategyTotalPitTrades
                .MaxContractMargin = poNew.MaxContractMargin
                .BlockExpiring = poNew.BlockExpiring
                .PriceBanding = poNew.PriceBanding
                .MaxContractDayMargin = poNew.MaxContractDayMargin
                Return poExisting
            End With
        End If
    End Function
End Class
