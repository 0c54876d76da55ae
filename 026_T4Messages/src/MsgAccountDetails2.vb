' Wraps a MsgAccountDetails and sends a smaller subset of its fields in a more compact binary
' layout, with its own version sequence. The compact layout uses short strings, two-byte
' percentages and presence flags for optional groups. BuildMessageBytes reads from Details, and
' ParseMessageBytes builds a fresh Details object, filling only the fields this layout carries and
' defaulting fields missing from older versions. XML output is handed off to the wrapped object's
' ToXML.
Imports System.IO

Public Class MsgAccountDetails2
    Inherits Message

    ''' <summary>
    ''' Independent of MsgAccountDetails' version. ParseMessageBytes' highest gate is &gt; 13, so
    ''' appending a field means adding a &gt; 14 block and raising this to 15.
    ''' </summary>
    Private Const mciMessageVersion As Short = 14

    ''' <summary>
    ''' Holds the account data. It must be set before BuildMessageBytes or BuildMessageXML runs,
    ''' because both dereference it.
    ''' </summary>
    Public Details As MsgAccountDetails

    Public Sub New()
        MyBase.New( _
         MessageType.AccountDetails2, _
         MessageCategory.Account, _
         mciMessageVersion)
    End Sub
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New( _
         MessageType.AccountDetails2, _
         MessageCategory.Account, _
         piMessageVersion, _
         mciMessageVersion, _
         pbData, _
         True, _
         False)
    End Sub
    ''' <summary>
    ''' Stores the caller's object by reference, so later changes to poDetails show up in the bytes
    ''' built from this message.
    ''' </summary>
    Public Sub New(ByVal poDetails As MsgAccountDetails)
        MyBase.New( _
         MessageType.AccountDetails2, _
         MessageCategory.Account, _
         mciMessageVersion)
        Details = poDetails
    End Sub
    ''' <summary>
    ''' Left empty, so Details stays Nothing until the constructor taking poDetails or
    ''' ParseMessageBytes sets it.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
    End Sub
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim moMemoryStream As New MemoryStream
        Dim moBinaryWriter As New BinaryWriter(moMemoryStream, System.Text.Encoding.UTF8)
        Dim blnPresent As Boolean


        ' Strings use the short-string helper here, unlike the BinaryWriter strings in
        ' MsgAccountDetails, so the two layouts are not interchangeable.
        WriteShortString(moBinaryWriter, Details.AccountID)
        WriteShortString(moBinaryWriter, Details.AccountName)
        WriteShortString(moBinaryWriter, Details.Account)
        If Details.Enabled = AccountEnabled.True Then
            WriteBoolean(moBinaryWriter, True)
        Else
            WriteBoolean(moBinaryWriter, False)
        End If
        WriteBoolean(moBinaryWriter, Details.Deleted)
        moBinaryWriter.Write(Details.MaxClipSize)
        WriteBoolean(moBinaryWriter, Details.PreTradeDisabled)
        WriteBoolean(moBinaryWriter, Details.PositionRollover)
        WriteBoolean(moBinaryWriter, Details.PLRollover)
        WriteShortString(moBinaryWriter, Details.FirmID)
        moBinaryWriter.Write(Details.MinBalance)
        ' The percentages travel as two-byte values and are read back with ReadInt at
        ' IntSize.Short.
        WriteInt(moBinaryWriter, Details.MarginPC, IntSize.Short)
        moBinaryWriter.Write(Details.LossLimit)
        WriteInt(moBinaryWriter, Details.LossLimitPC, IntSize.Short)
        WriteInt(moBinaryWriter, Details.OvernightMarginPC, IntSize.Short)
        WriteBoolean(moBinaryWriter, Details.OrderRouting)
        ' A flag byte precedes the time pair. When both times are "", only a False byte is
        ' written, and the reader restores both as "".
        blnPresent = Details.ActiveTimeStart <> "" OrElse Details.ActiveTimeStop <> ""
        WriteBoolean(moBinaryWriter, blnPresent)
        If blnPresent Then
            WriteShortString(moBinaryWriter, Details.ActiveTimeStart)
            WriteShortString(moBinaryWriter, Details.ActiveTimeStop)
        End If
        ' The group is sent if any threshold exceeds -1. For example, PL = 80 with the others at
        ' -1 writes True followed by three shorts, including both -1 values.
        blnPresent = Details.WarningThresholdPL > -1 OrElse Details.WarningThresholdLossLimit > -1 OrElse Details.WarningThresholdMargin > -1
        WriteBoolean(moBinaryWriter, blnPresent)
        If blnPresent Then
            WriteInt(moBinaryWriter, Details.WarningThresholdPL, IntSize.Short)
            WriteInt(moBinaryWriter, Details.WarningThresholdLossLimit, IntSize.Short)
            WriteInt(moBinaryWriter, Details.WarningThresholdMargin, IntSize.Short)
        End If
        WriteShortString(moBinaryWriter, Details.Firm)
        WriteInt(moBinaryWriter, Details.Mode, IntSize.Byte)
        ' Full Enabled value after the boolean above; readers of version > 2 replace the
        ' boolean-derived value with it.
        WriteInt(moBinaryWriter, Details.Enabled, IntSize.Byte)
        moBinaryWriter.Write(Details.MaxAccountPosition)
        moBinaryWriter.Write(Details.DayLossLimit)
        WriteShortString(moBinaryWriter, Details.DisplayName)
        moBinaryWriter.Write(Details.WideMarket)
        WriteBoolean(moBinaryWriter, Details.UsePLForMargin)
        WriteInt(moBinaryWriter, Details.MarginType, IntSize.Byte)
        ' RiskDetails and GroupName use BinaryWriter's length-prefixed strings, matched by
        ' ReadString in the parser.
        moBinaryWriter.Write(Details.RiskDetails)
        moBinaryWriter.Write(Details.PriceBanding)
        Write7BitInt(moBinaryWriter, Details.DayLossLimitPC)
        moBinaryWriter.Write(Details.OptionsSettlement)
        moBinaryWriter.Write(IfNull(Details.GroupName, ""))
        moBinaryWriter.Write(Details.UsePremiumForMargin)
        moBinaryWriter.Write(Details.WarningThresholdMinNetEquity)
        Return moMemoryStream.ToArray
    End Function
    ''' <summary>
    ''' Mirrors BuildMessageBytes. Fields this layout never carries, such as ParentFirmID,
    ''' MaxPosition and StrategyMaxClipSize, stay as the new MsgAccountDetails is constructed.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim moMemoryStream As New MemoryStream(pbData)
        Dim moBinaryReader As New BinaryReader(moMemoryStream, System.Text.Encoding.UTF8)

        Details = New MsgAccountDetails
        ' Upper-cased like in MsgAccountDetails, so IDs compare the same whichever message
        ' delivered them.
        Details.AccountID = UCase(ReadShortString(moBinaryReader))
        Details.AccountName = ReadShortString(moBinaryReader)
        Details.Account = ReadShortString(moBinaryReader)
        If ReadBoolean(moBinaryReader) Then
            Details.Enabled = AccountEnabled.True
        Else
            Details.Enabled = AccountEnabled.False
        End If
        Details.Deleted = ReadBoolean(moBinaryReader)
        Details.MaxClipSize = moBinaryReader.ReadInt32
        Details.PreTradeDisabled = ReadBoolean(moBinaryReader)
        Details.PositionRollover = ReadBoolean(moBinaryReader)
        Details.PLRollover = ReadBoolean(moBinaryReader)
        Details.FirmID = UCase(ReadShortString(moBinaryReader))
        Details.MinBalance = moBinaryReader.ReadDouble
        Details.MarginPC = ReadInt(moBinaryReader, IntSize.Short)
        Details.LossLimit = moBinaryReader.ReadDouble
        Details.LossLimitPC = ReadInt(moBinaryReader, IntSize.Short)
        Details.OvernightMarginPC = ReadInt(moBinaryReader, IntSize.Short)
        Details.OrderRouting = ReadBoolean(moBinaryReader)
        ' The presence flag decides whether the time pair follows. Without the flag both times
        ' become "".
        If ReadBoolean(moBinaryReader) Then
            Details.ActiveTimeStart = ReadShortString(moBinaryReader)
            Details.ActiveTimeStop = ReadShortString(moBinaryReader)
        Else
            Details.ActiveTimeStart = ""
            Details.ActiveTimeStop = ""
        End If
        If ReadBoolean(moBinaryReader) Then
            Details.WarningThresholdPL = ReadInt(moBinaryReader, IntSize.Short)
            Details.WarningThresholdLossLimit = ReadInt(moBinaryReader, IntSize.Short)
            Details.WarningThresholdMargin = ReadInt(moBinaryReader, IntSize.Short)
        Else
            ' An absent threshold group restores all three values as -1, which is the same state
            ' that made the writer omit them.
            Details.WarningThresholdPL = -1
            Details.WarningThresholdLossLimit = -1
            Details.WarningThresholdMargin = -1
        End If
        Details.Firm = ReadShortString(moBinaryReader)
        ' Each gate covers data appended at version n+1; older data falls to the Else defaults.
        If MessageVersion > 1 Then
            Details.Mode = ReadInt(moBinaryReader, IntSize.Byte)
        Else
            Details.Mode = False
        End If
        ' There is no Else, so version-2 data keeps the Enabled value derived from the boolean.
        If MessageVersion > 2 Then
            Details.Enabled = ReadInt(moBinaryReader, IntSize.Byte)
        End If
        If MessageVersion > 3 Then
            Details.MaxAccountPosition = moBinaryReader.ReadInt32
        Else
            Details.MaxAccountPosition = -1
        End If
        If MessageVersion > 4 Then
            Details.DayLossLimit = moBinaryReader.ReadDouble
        Else
            Details.DayLossLimit = 0
        End If
        If MessageVersion > 5 Then
            Details.DisplayName = ReadShortString(moBinaryReader)
        Else
            Details.DisplayName = ""
        End If
        If MessageVersion > 6 Then
            Details.WideMarket = moBinaryReader.ReadInt32
        Else
            Details.WideMarket = -1
        End If
        If MessageVersion > 7 Then
            Details.UsePLForMargin = ReadBoolean(moBinaryReader)
        Else
            Details.UsePLForMargin = True
        End If
        If MessageVersion > 8 Then
            Details.MarginType = ReadInt(moBinaryReader, IntSize.Byte)
        Else
            Details.MarginType = False
        End If
        If MessageVersion > 9 Then
            Details.RiskDetails = moBinaryReader.ReadString
        Else
            Details.RiskDetails = ""
        End If
        If MessageVersion > 10 Then
            Details.PriceBanding = moBinaryReader.ReadInt32
        Else
            Details.PriceBanding = -1
        End If
        If MessageVersion > 11 Then
            Details.DayLossLimitPC = Read7BitInt(moBinaryReader)
        Else
            Details.DayLossLimitPC = 0
        End If
        ' Version 13 added OptionsSettlement and GroupName together, so both are read or both are
        ' defaulted.
        If MessageVersion > 12 Then
            Details.OptionsSettlement = moBinaryReader.ReadBoolean
            Details.GroupName = moBinaryReader.ReadString
        Else
            Details.OptionsSettlement = False
            Details.GroupName = ""
        End If
        If MessageVersion > 13 Then
            Details.UsePremiumForMargin = moBinaryReader.ReadBoolean
            Details.WarningThresholdMinNetEquity = moBinaryReader.ReadDouble
        Else
            Details.UsePremiumForMargin = False
            Details.WarningThresholdMinNetEquity = 0.0R
        End If
    End Sub
    ''' <summary>
    ''' Produces the same XML as the wrapped MsgAccountDetails, so that element carries its own
    ''' message type rather than this one's.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Return Details.ToXML
    End Function
End Class
