' Holds firm-level auto-liquidation settings and the rules that map a context type and a trigger
' type to the actions to take. FirmAutoLiq and the alert classes only hold properties; their
' DefaultValue attributes tell designers and serializers the defaults but do not set them.
' FirmTriggerActions keeps a list of TriggerContext objects, one per context type when they are
' added through AddTriggerAction, and its lookups read only the first context of a given type.
' CreateDefaultAll builds the standard rule set by making those calls.
Imports System.ComponentModel

Namespace T4
Public Class FirmAutoLiq
    <DefaultValue(False)>
    Public Property Enabled As Boolean

    <DefaultValue(0)>
    Public Property PreTradeMarginPC As Integer

    <DefaultValue(0)>
    Public Property DayTradingMarginPC As Integer

    <DefaultValue(0)>
    Public Property OvernightMarginPC As Integer

    <DefaultValue("")>
    Public Property PolicyURL As String

    <DefaultValue(False)>
    Public Property GetClosedTimeForLiquidationDisabled As Boolean

    <DefaultValue(False)>
    Public Property DisableMarginPreTradeChecks As Boolean

    <DefaultValue(False)>
    Public Property DisableNetEquityPreTradeChecks As Boolean

    ''' <summary>
    ''' Stored untyped and not limited when set, so any value is kept as given and limited only when
    ''' read.
    ''' </summary>
    Private miAccountBlockedSeconds As Object

    <DefaultValue(0)>
    Public Property AccountBlockedSeconds As Integer
        Get
            ' Limits the value to the range 0 to 600. A stored 900 reads as 600, -5 reads as 0,
            ' and 120 reads as 120.
            Return Math.Max(Math.Min(miAccountBlockedSeconds, 600), 0)
        End Get
        Set(value As Integer)
            miAccountBlockedSeconds = value
        End Set
    End Property

    ''' <summary>
    ''' Not created here, so it stays Nothing until it is assigned or deserialized. Email and
    ''' GoogleChat below work the same way.
    ''' </summary>
    Public Property FailedLiquidationAlert As FailedLiquidationAlert
End Class

Public Class FailedLiquidationAlert

    <DefaultValue(False)>
    Public Property Enabled As Boolean

    Public Property Email As FailedLiquidationAlertEmail
    Public Property GoogleChat As FailedLiquidationAlertGoogleChat
End Class

Public Class FailedLiquidationAlertEmail
    Public Property ToAddresses As List(Of String)
End Class

Public Class FailedLiquidationAlertGoogleChat
    Public Property WebhookUrl As String
End Class

Public Class FirmTriggerActions
    ''' <summary>
    ''' Created with the object and read-only, so callers can add to the list but cannot replace it.
    ''' </summary>
    Public ReadOnly Property Contexts As New List(Of TriggerContext)

    ''' <summary>
    ''' Count converts to Boolean, so any nonzero count gives True. An empty list is left out by
    ''' serializers that follow the ShouldSerialize pattern.
    ''' </summary>
    Public Function ShouldSerializeContexts() As Boolean
        Return Contexts.Count
    End Function

    Public Function HasTriggerAction(contextType As TriggerContextType,
                                     triggerType As TriggerType,
                                     actionType As TriggerActionType) As Boolean

        ' Only the first context of this type is checked. If a matching context lacks the trigger
        ' and action pair, the result is False.
        Dim oTriggerContext = Contexts.Where(Function(c) c.ContextType = contextType).FirstOrDefault

        Return oTriggerContext IsNot Nothing AndAlso
            oTriggerContext.HasTriggerAction(triggerType, actionType)
    End Function

    Public Function TryGetTriggerContext(contextType As TriggerContextType,
                                         ByRef context As TriggerContext) As Boolean

        Dim oTriggerContext = Contexts.Where(Function(c) c.ContextType = contextType).FirstOrDefault

        ' Set to Nothing when there is no match, so the returned flag and the ByRef value always
        ' agree.
        context = oTriggerContext

        Return context IsNot Nothing
    End Function

    Public Function AddTriggerAction(contextType As TriggerContextType,
                                     triggerType As TriggerType,
                                     actionType As TriggerActionType) As TriggerAction

        Dim oTriggerContext = Contexts.Where(Function(c) c.ContextType = contextType).FirstOrDefault
        ' Creates and adds the context on first use. This keeps one context per type as long as
        ' contexts are only added through this method.
        If oTriggerContext Is Nothing Then
            oTriggerContext = New TriggerContext With {.ContextType = contextType}
            Contexts.Add(oTriggerContext)
        End If
        Return oTriggerContext.AddTriggerAction(triggerType, actionType)
    End Function

    ''' <summary>
    ''' Puts every entry into a single AutoLiq context: 19 actions spread over seven trigger types.
    ''' </summary>
    Public Shared Function CreateDefaultAll() As FirmTriggerActions
        Dim oFirmTriggerActions As New FirmTriggerActions

        oFirmTriggerActions.AddTriggerAction(TriggerContextType.AutoLiq, TriggerType.InsufficientMargin, TriggerActionType.AutoLiqPosition)
        oFirmTriggerActions.AddTriggerAction(TriggerContextType.AutoLiq, TriggerType.InsufficientMargin, TriggerActionType.CancelAllWorkingPosition)
        oFirmTriggerActions.AddTriggerAction(TriggerContextType.AutoLiq, TriggerType.InsufficientMargin, TriggerActionType.AutoLiqNotification)

        oFirmTriggerActions.AddTriggerAction(TriggerContextType.AutoLiq, TriggerType.MarketExpiration, TriggerActionType.AutoLiqPosition)
        oFirmTriggerActions.AddTriggerAction(TriggerContextType.AutoLiq, TriggerType.MarketExpiration, TriggerActionType.CancelAllWorkingPosition)
        oFirmTriggerActions.AddTriggerAction(TriggerContextType.AutoLiq, TriggerType.MarketExpiration, TriggerActionType.AutoLiqNotification)

        oFirmTriggerActions.AddTriggerAction(TriggerContextType.AutoLiq, TriggerType.PriceLimit, TriggerActionType.AutoLiqPosition)
        oFirmTriggerActions.AddTriggerAction(TriggerContextType.AutoLiq, TriggerType.PriceLimit, TriggerActionType.CancelAllWorkingPosition)
        oFirmTriggerActions.AddTriggerAction(TriggerContextType.AutoLiq, TriggerType.PriceLimit, TriggerActionType.AutoLiqNotification)

        ' Unlike the three triggers above, MarketClose gets no cancel-working action.
        oFirmTriggerActions.AddTriggerAction(TriggerContextType.AutoLiq, TriggerType.MarketClose, TriggerActionType.AutoLiqPosition)
        oFirmTriggerActions.AddTriggerAction(TriggerContextType.AutoLiq, TriggerType.MarketClose, TriggerActionType.AutoLiqNotification)

        ' Loss-limit and minimum-equity triggers use account-level actions, while the triggers
        ' above use position-level ones.
        oFirmTriggerActions.AddTriggerAction(TriggerContextType.AutoLiq, TriggerType.LossLimitExceeded, TriggerActionType.AutoLiqAccount)
        oFirmTriggerActions.AddTriggerAction(TriggerContextType.AutoLiq, TriggerType.LossLimitExceeded, TriggerActionType.CancelAllWorkingAccount)
        oFirmTriggerActions.AddTriggerAction(TriggerContextType.AutoLiq, TriggerType.LossLimitExceeded, TriggerActionType.AutoLiqNotification)

        oFirmTriggerActions.AddTriggerAction(TriggerContextType.AutoLiq, TriggerType.MinimumEquity, TriggerActionType.AutoLiqAccount)
        oFirmTriggerActions.AddTriggerAction(TriggerContextType.AutoLiq, TriggerType.MinimumEquity, TriggerActionType.CancelAllWorkingAccount)
        oFirmTriggerActions.AddTriggerAction(TriggerContextType.AutoLiq, TriggerType.MinimumEquity, TriggerActionType.AutoLiqNotification)

        ' A liquidated position leads to two account-level actions: disabling the account, and
        ' liquidating and cancelling it.
        oFirmTriggerActions.AddTriggerAction(TriggerContextType.AutoLiq, TriggerType.PositionLiquidated, TriggerActionType.DisableAccount)
        oFirmTriggerActions.AddTriggerAction(TriggerContextType.AutoLiq, TriggerType.PositionLiquidated, TriggerActionType.AutoLiqAndCancelAccount)

        Return oFirmTriggerActions
    End Function

End Class
End Namespace
