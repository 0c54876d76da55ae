' Maps MIAX DoM message type codes onto T4 MessageType values through one shared function that
' keeps no state. Each of the fourteen handled codes has its own MIAXOnyx-prefixed counterpart;
' for example, AddOrderMessage gives MIAXOnyxAddOrder. Any other code is traced as an error and
' mapped to Heartbeat instead of raising an exception.
Imports T4.Messages.MIAXOnyxAppV1.MsgMIAXDoM

''' <summary>
''' Class for managing Onyx native messaging in T4 native message format.
''' </summary>
<CLSCompliant(False)> _
Public Class MIAXOnyx

    ''' <summary>
    ''' The mapping is a plain one-to-one Select Case, so a new DoM type needs its own Case here or
    ''' it falls into the Else branch.
    ''' </summary>
    Public Shared Function GetT4MessageTypeFromOnyxMessageTypeCode(ByVal penDomMessageType As T4.Messages.MIAXOnyxAppV1.MsgMIAXDoM.MIAXDoMMessageType) As MessageType
        Select Case penDomMessageType
            Case MIAXDoMMessageType.DeleteOrderMessage
                Return MessageType.MIAXOnyxDeleteOrder
            Case MIAXDoMMessageType.AddOrderMessage
                Return MessageType.MIAXOnyxAddOrder
            Case MIAXDoMMessageType.InstrumentClearMessage
                Return MessageType.MIAXOnyxInstrumentClear
            Case MIAXDoMMessageType.OrderExecutionMessage
                Return MessageType.MIAXOnyxOrderExecution
            Case MIAXDoMMessageType.TradeCancelMessage
                Return MessageType.MIAXOnyxTradeCancel
            Case MIAXDoMMessageType.ModifyOrderMessage
                Return MessageType.MIAXOnyxModifyOrder
            Case MIAXDoMMessageType.SystemState
                Return MessageType.MIAXOnyxSystemState
            Case MIAXDoMMessageType.ComplexInstrumentDefinition
                Return MessageType.MIAXOnyxComplexInstrumentDefinition
            Case MIAXDoMMessageType.SimpleInstrumentDefinition
                Return MessageType.MIAXOnyxSimpleInstrumentDefinition
            Case MIAXDoMMessageType.InstrumentTradingStatusNotification
                Return MessageType.MIAXOnyxInstrumentTradingStatusNotification
            Case MIAXDoMMessageType.AnticipatedOpeningPrice
                Return MessageType.MIAXOnyxAnticipatedOpeningPrice
            Case MIAXDoMMessageType.SettlementPriceUpdate
                Return MessageType.MIAXOnyxSettlementPriceUpdate
            Case MIAXDoMMessageType.OpenInterestUpdate
                Return MessageType.MIAXOnyxOpenInterestUpdate
            Case MIAXDoMMessageType.TotalVolumeUpdate
                Return MessageType.MIAXOnyxTotalVolumeUpdate
            Case Else
                ' This goes through Tracing.ErrorTrace, so the text appears only when error
                ' tracing is enabled, which is the default level.
                Tracing.ErrorTrace("MCastPacket.GetT4MessageType(), Unrecognized message type: {0}", penDomMessageType)
                ' Heartbeat is also the fallback, so from the return value alone a caller cannot
                ' tell an unrecognised code from a real heartbeat.
                Return MessageType.Heartbeat
        End Select
    End Function
End Class
