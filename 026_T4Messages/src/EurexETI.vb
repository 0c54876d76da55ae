''' <summary>
''' Translates between Eurex ETI numeric template ids and MessageType values in both directions,
''' using two hand-written Select Case tables. GetMessageTypeForTemplate decodes an id, and
''' GetTemplateForMessageType is its inverse for every id listed, so a decoded template encodes back
''' unchanged. For example, 10104 gives EurexETIBookOrderExecution, and that type gives 10104 again.
''' A template added to one table needs the mirror case in the other.
''' </summary>
Public Class EurexETI

   ''' <summary>
   ''' Returns a <see cref="MessageType"/> value corresponding  to one of the Eurex ETI templates.
   ''' </summary>
   ''' <param name="piTemplate">Eurex ETI template id.</param>
   ''' <returns>The <see cref="MessageType"/> corresponding to the given Eurex ETI template.</returns>
   Public Shared Function GetMessageTypeForTemplate(piTemplate As Integer) As MessageType

      ' Cases are grouped by function area, not sorted by id. Select Case matches on value alone,
      ' so moving a case between groups changes nothing.
      Select Case piTemplate

         '' Connection Gateway
         Case 10020 : Return MessageType.EurexETIConnectionGatewayRequest
         Case 10021 : Return MessageType.EurexETIConnectionGatewayResponse

         '' Session Management
         Case 10000 : Return MessageType.EurexETISessionLogon
         ' Session ids are neither contiguous nor paired by adding one. User logout is 10029 but
         ' its response is 10024, so no range arithmetic can stand in for these cases.
         Case 10001 : Return MessageType.EurexETISessionLogonResponse
         Case 10002 : Return MessageType.EurexETISessionLogout
         Case 10003 : Return MessageType.EurexETISessionLogoutResponse
         Case 10012 : Return MessageType.EurexETISessionLogoutNotification
         ' 10011 and 10023 are two distinct types, and each needs its own case.
         Case 10011 : Return MessageType.EurexETIHeartbeat
         Case 10023 : Return MessageType.EurexETIHeartbeatNotification
         Case 10018 : Return MessageType.EurexETIUserLogon
         Case 10019 : Return MessageType.EurexETIUserLogonResponse
         Case 10029 : Return MessageType.EurexETIUserLogout
         Case 10024 : Return MessageType.EurexETIUserLogoutResponse
         Case 10028 : Return MessageType.EurexETIThrottleUpdateNotification

         '' Market Data/Order Book
         Case 10025 : Return MessageType.EurexETISubscribe
         ' Here too the response id (10005) is lower than the request id (10025).
         Case 10005 : Return MessageType.EurexETISubscribeResponse
         Case 10006 : Return MessageType.EurexETIUnsubscribe
         Case 10007 : Return MessageType.EurexETIUnsubscribeResponse
         Case 10008 : Return MessageType.EurexETIRetransmit
         Case 10009 : Return MessageType.EurexETIRetransmitResponse
         Case 10026 : Return MessageType.EurexETIRetransmitOrderQuote
         Case 10027 : Return MessageType.EurexETIRetransmitOrderQuoteResponse
         ' 10010 sits under this heading but is matched like any other id, since the heading has
         ' no effect on matching.
         Case 10010 : Return MessageType.EurexETIReject

         '' Strategies
         Case 10301 : Return MessageType.EurexETICreateStrategy
         ' The 103xx ids are shared between strategies (10301, 10302) and administrative events
         ' (10307, 10308), so the hundreds digit does not identify a group.
         Case 10302 : Return MessageType.EurexETICreateStrategyResponse

         '' Order Entry
         Case 10100 : Return MessageType.EurexETINewOrderSingle
         ' 10138, 10140 and 10142 decode here, and GetTemplateForMessageType maps their types
         ' back to the same ids.
         Case 10138 : Return MessageType.EurexETINewOrderSingleorMultiLeg
         ' 10113 is a different template from 10138 and maps to a different type, so both cases
         ' are needed.
         Case 10113 : Return MessageType.EurexETINewOrderMultiLeg
         Case 10101 : Return MessageType.EurexETINewOrderResponse
         Case 10103 : Return MessageType.EurexETIImmediateExecutionResponse
         Case 10104 : Return MessageType.EurexETIBookOrderExecution
         Case 10106 : Return MessageType.EurexETIReplaceOrderSingle
         ' Replace and cancel each come in single, multi-leg and single-or-multi-leg forms with
         ' unrelated ids: 10106, 10114 and 10140 for replace, and 10109, 10123 and 10142 for
         ' cancel.
         Case 10114 : Return MessageType.EurexETIReplaceOrderMultiLeg
         Case 10140 : Return MessageType.EurexETIReplaceOrderSingleorMultiLeg
         Case 10107 : Return MessageType.EurexETIReplaceOrderResponse
         Case 10109 : Return MessageType.EurexETICancelOrderSingle
         Case 10123 : Return MessageType.EurexETICancelOrderMultiLeg
         Case 10110 : Return MessageType.EurexETICancelOrderResponse
         Case 10112 : Return MessageType.EurexETICancelOrderNotification
         Case 10142 : Return MessageType.EurexETICancelOrderSingleorMultiLeg
         Case 10122 : Return MessageType.EurexETIOrderMassCancellationNotification
         Case 10117 : Return MessageType.EurexETIExtendedOrderInformation

         '' Quote
         Case 10401 : Return MessageType.EurexETIQuoteRequest
         Case 10402 : Return MessageType.EurexETIQuoteRequestResponse

         '' Execution reports
         Case 10500 : Return MessageType.EurexETITradeNotification
         Case 10501 : Return MessageType.EurexETITradeNotificationStatus

         '' Administrative
         Case 10030 : Return MessageType.EurexETIServiceAvailability
         Case 10031 : Return MessageType.EurexETINews
         Case 10307 : Return MessageType.EurexETITradingSessionEvent
         Case 10034 : Return MessageType.EurexETIEntitlementNotification
         Case 10033 : Return MessageType.EurexETIRiskNotification
         Case 10308 : Return MessageType.EurexETIMassCancellationEvent
         Case 10032 : Return MessageType.EurexETIGapFill
         Case 10037 : Return MessageType.EurexETILegalNotification
         ' 10043 decodes to its own notification type, separate from EurexETIUserLogoutResponse
         ' (10024) in the session block.
         Case 10043 : Return MessageType.EurexETIUserLogoutNotification

         Case Else
            ' The return type is not nullable, so Nothing becomes the enum's zero value. An
            ' unknown id such as 99999 therefore comes back as that value, not as null.
            Return Nothing
      End Select
   End Function

   ''' <summary>
   ''' Returns the Eurex ETI template corresponding to the given <see cref="MessageType"/>.
   ''' </summary>
   ''' <param name="penMessageType">The <see cref="MessageType"/> to be looked up.</param>
   ''' <returns>The Eurex ETI template id corresponding to penMessageType or zero (0) if no corresponding values exists.</returns>
   Public Shared Function GetTemplateForMessageType(penMessageType As MessageType) As Integer

      ' Mirror of GetMessageTypeForTemplate: each type here must return the id that decodes back
      ' to it there.
      Select Case penMessageType
         '' Connection Gateway
         Case MessageType.EurexETIConnectionGatewayRequest : Return 10020
         Case MessageType.EurexETIConnectionGatewayResponse : Return 10021

         '' Session Management
         Case MessageType.EurexETISessionLogon : Return 10000
         ' The session logon and logout ids do run consecutively (10000 to 10003), unlike the user
         ' logout pair further down.
         Case MessageType.EurexETISessionLogonResponse : Return 10001
         Case MessageType.EurexETISessionLogout : Return 10002
         Case MessageType.EurexETISessionLogoutResponse : Return 10003
         Case MessageType.EurexETISessionLogoutNotification : Return 10012
         Case MessageType.EurexETIHeartbeat : Return 10011
         Case MessageType.EurexETIHeartbeatNotification : Return 10023
         Case MessageType.EurexETIUserLogon : Return 10018
         Case MessageType.EurexETIUserLogonResponse : Return 10019
         Case MessageType.EurexETIUserLogout : Return 10029
         Case MessageType.EurexETIUserLogoutResponse : Return 10024
         Case MessageType.EurexETIThrottleUpdateNotification : Return 10028

         '' Market Data/Order Book
         Case MessageType.EurexETISubscribe : Return 10025
         ' SubscribeResponse encodes as 10005 although EurexETISubscribe is 10025. Copy each value
         ' from the decoding table rather than inferring it from its neighbours.
         Case MessageType.EurexETISubscribeResponse : Return 10005
         Case MessageType.EurexETIUnsubscribe : Return 10006
         Case MessageType.EurexETIUnsubscribeResponse : Return 10007
         Case MessageType.EurexETIRetransmit : Return 10008
         Case MessageType.EurexETIRetransmitResponse : Return 10009
         Case MessageType.EurexETIRetransmitOrderQuote : Return 10026
         Case MessageType.EurexETIRetransmitOrderQuoteResponse : Return 10027
         Case MessageType.EurexETIReject : Return 10010

         '' Strategies
         Case MessageType.EurexETICreateStrategy : Return 10301
         ' Strategy creation and its response sit at 10301 and 10302, outside the 100xx block.
         Case MessageType.EurexETICreateStrategyResponse : Return 10302

         '' Order Entry
         Case MessageType.EurexETINewOrderSingle : Return 10100
         ' The SingleorMultiLeg types map to 10138, 10140 and 10142.
         Case MessageType.EurexETINewOrderSingleorMultiLeg : Return 10138
         Case MessageType.EurexETINewOrderMultiLeg : Return 10113
         Case MessageType.EurexETINewOrderResponse : Return 10101
         Case MessageType.EurexETIImmediateExecutionResponse : Return 10103
         Case MessageType.EurexETIBookOrderExecution : Return 10104
         Case MessageType.EurexETIReplaceOrderSingle : Return 10106
         Case MessageType.EurexETIReplaceOrderMultiLeg : Return 10114
         Case MessageType.EurexETIReplaceOrderSingleorMultiLeg : Return 10140
         Case MessageType.EurexETIReplaceOrderResponse : Return 10107
         Case MessageType.EurexETICancelOrderSingle : Return 10109
         Case MessageType.EurexETICancelOrderMultiLeg : Return 10123
         Case MessageType.EurexETICancelOrderResponse : Return 10110
         Case MessageType.EurexETICancelOrderNotification : Return 10112
         Case MessageType.EurexETICancelOrderSingleorMultiLeg : Return 10142
         Case MessageType.EurexETIOrderMassCancellationNotification : Return 10122
         Case MessageType.EurexETIExtendedOrderInformation : Return 10117

         '' Quote
         Case MessageType.EurexETIQuoteRequest : Return 10401
         Case MessageType.EurexETIQuoteRequestResponse : Return 10402

         '' Execution reports
         Case MessageType.EurexETITradeNotification : Return 10500
         Case MessageType.EurexETITradeNotificationStatus : Return 10501

         '' Administrative
         Case MessageType.EurexETIServiceAvailability : Return 10030
         Case MessageType.EurexETINews : Return 10031
         Case MessageType.EurexETITradingSessionEvent : Return 10307
         Case MessageType.EurexETIEntitlementNotification : Return 10034
         Case MessageType.EurexETIRiskNotification : Return 10033
         Case MessageType.EurexETIMassCancellationEvent : Return 10308
         Case MessageType.EurexETIGapFill : Return 10032
         Case MessageType.EurexETILegalNotification : Return 10037
         Case MessageType.EurexETIUserLogoutNotification : Return 10043

         Case Else
            ' No listed template is 0, so a 0 result can only mean the MessageType is not in this
            ' table.
            Return 0
      End Select
   End Function

End Class
