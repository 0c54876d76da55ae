' Carries a MsgOrderUpdateStatus inside its own compact binary layout instead of that message's
' layout. BuildMessageBytes reads every field from the nested Update and writes it with short
' strings and byte-sized enums. ParseMessageBytes builds a fresh MsgOrderUpdateStatus and fills it
' field by field, skipping fields newer than the sender's version. Both methods must keep the same
' field order, and the wrapper needs Update set before it can be built or turned into XML.
Option Explicit On
Option Strict On

''' <summary> A wrapper for the MsgOrderUpdateStatus message.  Prior to version 5.11 this message was not rigidly 
''' defined, sometimes simply wrapping the order update status.  5.11 varied the message by nesting the
''' order update status within the structure.  This message is no longer used as the nesting
''' capability has been added to the MsgResponseDetails concept. </summary>
<Obsolete("Not needed when all clients are running 4.7.14")>
Public Class MsgOrderUpdateStatus2 : Inherits T4.Messages.Message
    ''' <summary>
    ''' Each parse gate "MessageVersion &gt; n" reads a field added in version n + 1, while the
    ''' build always writes the full version 13 layout, so any new field must be appended at the end
    ''' and this constant raised.
    ''' </summary>
    Private Const mciMessageVersion As Short = 13
    ''' <summary>The nested order update status message</summary>
    Public Update As T4.Messages.MsgOrderUpdateStatus
    Public Sub New()
        MyBase.New(MessageType.OrderUpdateStatus2, MessageCategory.Order, mciMessageVersion)
    End Sub
    Public Sub New(piMessageVersion As Short, pbData() As Byte)
        MyBase.New(MessageType.OrderUpdateStatus2, MessageCategory.Order, piMessageVersion, mciMessageVersion, pbData)
    End Sub
    ''' <summary>
    ''' Keeps a reference to the given message, so later changes to poUpdate appear in what this
    ''' wrapper builds.
    ''' </summary>
    Public Sub New(poUpdate As T4.Messages.MsgOrderUpdateStatus)
        MyBase.New(MessageType.OrderUpdateStatus2, MessageCategory.Order, mciMessageVersion)
        Me.Update = poUpdate
    End Sub
    ''' <summary>
    ''' Nothing to set up here, so Update stays Nothing until the wrapping constructor or
    ''' ParseMessageBytes assigns it; building bytes or XML before that dereferences Nothing and
    ''' throws.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
    End Sub
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim stmOutput As New IO.MemoryStream
        Dim bnwOutput As New IO.BinaryWriter(stmOutput, System.Text.Encoding.UTF8)
        Dim poCurrent As T4.Messages.MsgOrderUpdateStatus = Me.Update
        ' The shared base fields use the static helper paired with BaseParseMessageBytes2, not the
        ' instance writer used by MsgOrderUpdateStatus itself.
        MsgOrderUpdateBase.BaseBuildMessageBytes2(bnwOutput, poCurrent)
        Message.WriteShortString(bnwOutput, poCurrent.ExchangeOrderID)
        bnwOutput.Write(poCurrent.CurrentVolume)
        bnwOutput.Write(poCurrent.CurrentLimitTicks)
        bnwOutput.Write(poCurrent.CurrentStopTicks)
        ' Enums go out as a single byte here, where the nested message's own layout uses four; the
        ' parse reads them back with IntSize.Byte.
        Message.WriteInt(bnwOutput, Convert.ToInt32(poCurrent.PriceType), Message.IntSize.Byte)
        Message.WriteInt(bnwOutput, Convert.ToInt32(poCurrent.TimeType), Message.IntSize.Byte)
        bnwOutput.Write(poCurrent.WorkingVolume)
        Message.WriteShortString(bnwOutput, poCurrent.ExecutingLoginID)
        Message.WriteShortString(bnwOutput, poCurrent.UserID)
        Message.WriteShortString(bnwOutput, poCurrent.UserName)
        Message.WriteShortString(bnwOutput, poCurrent.UserAddress)
        Message.WriteShortString(bnwOutput, poCurrent.SessionID)
        Message.WriteShortString(bnwOutput, poCurrent.AppID)
        Message.WriteShortString(bnwOutput, poCurrent.AppName)
        Message.WriteInt(bnwOutput, Convert.ToInt32(poCurrent.ActivationType), Message.IntSize.Byte)
        Message.WriteShortString(bnwOutput, poCurrent.ActivationValue)
        bnwOutput.Write(poCurrent.TrailTicks)
        bnwOutput.Write(poCurrent.CurrentMaxShow)
        Message.WriteShortString(bnwOutput, poCurrent.RoutingUserID)
        Message.WriteShortString(bnwOutput, poCurrent.RoutingUserName)
        bnwOutput.Write(poCurrent.NewVolume)
        bnwOutput.Write(poCurrent.NewLimitTicks)
        bnwOutput.Write(poCurrent.NewStopTicks)
        bnwOutput.Write(poCurrent.NewMaxShow)
        Message.WriteShortString(bnwOutput, poCurrent.Tag)
        Message.WriteShortString(bnwOutput, poCurrent.TagClOrdId)
        Message.WriteShortString(bnwOutput, poCurrent.TagOrigClOrdId)
        ' SequenceOrder comes before SMPID in this layout, the reverse of the nested message's
        ' layout, to match the parse gates (SequenceOrder from version 5, SMPID and
        ' ATSRegulatoryID together from version 6).
        bnwOutput.Write(poCurrent.SequenceOrder)

        Message.WriteShortString(bnwOutput, poCurrent.SMPID)

        ' ExchangeLoginID, ExchangeLocation and ActivationDetails have no slot in this layout.
        Message.WriteShortString(bnwOutput, poCurrent.ATSRegulatoryID)

        bnwOutput.Write(poCurrent.MaxVolume)

        MsgOrderUpdateBase.BaseBuildMessageBytes3(bnwOutput, poCurrent)
        Message.WriteShortString(bnwOutput, poCurrent.AuthorizedTraderID)
        Message.WriteInt(bnwOutput, poCurrent.AppType, Message.IntSize.Byte)

        Message.WritePrice(bnwOutput, poCurrent.CurrentLimitPrice)
        Message.WritePrice(bnwOutput, poCurrent.CurrentStopPrice)
        ' NewLimitPrice and NewStopPrice are not written here; they go after the dictionary
        ' because they arrived in version 13.
        Message.WritePrice(bnwOutput, poCurrent.TrailPrice)
        Message.WriteStringDictionary(bnwOutput, poCurrent.InstructionExtra)

        Message.WritePrice(bnwOutput, poCurrent.NewLimitPrice)
        Message.WritePrice(bnwOutput, poCurrent.NewStopPrice)

        Return stmOutput.ToArray
    End Function

    ''' <summary>
    ''' Each parse replaces Update with a new message, so fields from an earlier Update never carry
    ''' over.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim stmInput As New IO.MemoryStream(pbData)
        Dim bnrInput As New IO.BinaryReader(stmInput, System.Text.Encoding.UTF8)
        Me.Update = New T4.Messages.MsgOrderUpdateStatus
        With Me.Update
            'order update status
            'update status mcidVersion 1
            MsgOrderUpdateBase.BaseParseMessageBytes2(bnrInput, Me.Update)
            .ExchangeOrderID = Message.ReadShortString(bnrInput)
            .CurrentVolume = bnrInput.ReadInt32()
            .CurrentLimitTicks = bnrInput.ReadInt32()
            .CurrentStopTicks = bnrInput.ReadInt32()
            .PriceType = CType(Message.ReadInt(bnrInput, Message.IntSize.Byte), PriceType)
            .TimeType = CType(Message.ReadInt(bnrInput, Message.IntSize.Byte), TimeType)
            .WorkingVolume = bnrInput.ReadInt32()
            .ExecutingLoginID = Message.ReadShortString(bnrInput)
            .UserID = UCase(Message.ReadShortString(bnrInput))
            .UserName = Message.ReadShortString(bnrInput)
            .UserAddress = Message.ReadShortString(bnrInput)
            .SessionID = UCase(Message.ReadShortString(bnrInput))
            .AppID = UCase(Message.ReadShortString(bnrInput))
            .AppName = Message.ReadShortString(bnrInput)
            .ActivationType = CType(Message.ReadInt(bnrInput, Message.IntSize.Byte), ActivationType)
            .ActivationValue = Message.ReadShortString(bnrInput)
            .TrailTicks = bnrInput.ReadInt32()
            .CurrentMaxShow = bnrInput.ReadInt32()
            ' Unlike the nested message's own parse, there is no version 1 fallback that copies
            ' UserID into RoutingUserID; these strings are always present.
            .RoutingUserID = Message.ReadShortString(bnrInput)
            .RoutingUserName = Message.ReadShortString(bnrInput)
            .NewVolume = bnrInput.ReadInt32()
            .NewLimitTicks = bnrInput.ReadInt32()
            .NewStopTicks = bnrInput.ReadInt32()
            .NewMaxShow = bnrInput.ReadInt32()
            ' Worked case: version 7 data reads Tag through MaxVolume, skips the third base block,
            ' then sets AuthorizedTraderID to "", AppType to its zero value and InstructionExtra
            ' to an empty dictionary.
            If Me.MessageVersion > 1 Then
                .Tag = Message.ReadShortString(bnrInput)
            Else
                .Tag = ""
            End If
            If Me.MessageVersion > 2 Then
                .TagClOrdId = Message.ReadShortString(bnrInput)
            Else
                .TagClOrdId = ""
            End If
            If Me.MessageVersion > 3 Then
                .TagOrigClOrdId = Message.ReadShortString(bnrInput)
            Else
                .TagOrigClOrdId = ""
            End If
            If Me.MessageVersion > 4 Then
                .SequenceOrder = bnrInput.ReadInt32()
            Else
                ' -1 marks a sequence position that the sender did not send.
                .SequenceOrder = -1
            End If
            If Me.MessageVersion > 5 Then
                .SMPID = Message.ReadShortString(bnrInput)
                .ATSRegulatoryID = Message.ReadShortString(bnrInput)
            Else
                .SMPID = ""
                .ATSRegulatoryID = ""
            End If

            If Me.MessageVersion > 6 Then
                .MaxVolume = bnrInput.ReadInt32()
            Else
                .MaxVolume = 0
            End If

            ' When the version is 7 or lower, no third base block is read and its fields stay as
            ' the new message left them.
            If Me.MessageVersion > 7 Then
                MsgOrderUpdateBase.BaseParseMessageBytes3(bnrInput, Me.Update)
            End If

            If Me.MessageVersion > 8 Then
                .AuthorizedTraderID = Message.ReadShortString(bnrInput)
            Else
                .AuthorizedTraderID = ""
            End If

            If Me.MessageVersion > 9 Then
                .AppType = CType(Message.ReadInt(bnrInput, Message.IntSize.Byte), ApplicationType)
            Else
                ' Nothing assigned to an enum gives its zero value.
                .AppType = Nothing
            End If

            ' Below version 11 the Price? fields are not assigned here and keep whatever the new
            ' message holds.
            If Me.MessageVersion > 10 Then
                .CurrentLimitPrice = Message.ReadPrice(bnrInput)
                .CurrentStopPrice = Message.ReadPrice(bnrInput)
                .TrailPrice = Message.ReadPrice(bnrInput)
            End If

            If Me.MessageVersion > 11 Then
                .InstructionExtra = ReadStringDictionary(bnrInput)
            Else
                .InstructionExtra = New Dictionary(Of String, String)
            End If

            If Me.MessageVersion > 12 Then
                .NewLimitPrice = Message.ReadPrice(bnrInput)
                .NewStopPrice = Message.ReadPrice(bnrInput)
            End If

        End With
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        ' The XML is the nested message's own XML, so it names OrderUpdateStatus with no wrapper
        ' element.
        Return Me.Update.ToXML()
    End Function

End Class
