''' <summary>
''' Maps Liffe XDP numeric codes to this program's MessageType values. One function works from a
''' Short packet type and the other from a message type code carried as a string. Both are plain
''' lookups with fixed defaults, so an unrecognised code is never an error.
''' </summary>
Public Class LiffeXDP
    Public Shared Function GetMessageTypeForPacketType(ByVal piPacketType As Short) As MessageType
        Select Case piPacketType
            Case 2 : Return MessageType.LiffeXDPHeartbeat
            Case 24 : Return MessageType.LiffeXDPHeartbeatResponse
            Case 20 : Return MessageType.LiffeXDPRetransmissionRequest
            Case 10 : Return MessageType.LiffeXDPRetransmissionResponse
            Case 22 : Return MessageType.LiffeXDPRefreshRequest
            Case 23 : Return MessageType.LiffeXDPRefreshResponse
            Case 799 : Return MessageType.LiffeXDPGenericDerivativesMessage
            ' Any unlisted packet type, including 0 or a negative value, becomes the generic
            ' Heartbeat, which is distinct from the LiffeXDPHeartbeat returned for 2.
            Case Else : Return MessageType.Heartbeat
        End Select
    End Function

    Public Shared Function LiffeMessageTypeToT4(ByVal psLiffeMessageType As String) As MessageType
        Select Case psLiffeMessageType
            Case "761" : Return MessageType.LiffeXDPExchangeMessage
            Case "752" : Return MessageType.LiffeXDPMarketStatus
            Case "702" : Return MessageType.LiffeXDPMarketUpdate
            Case "782" : Return MessageType.LiffeXDPOpenInterest
            Case "792" : Return MessageType.LiffeXDPOptionValuation
            Case "722" : Return MessageType.LiffeXDPOutrightStandingData
            Case "741" : Return MessageType.LiffeXDPProductAvailability
            Case "712" : Return MessageType.LiffeXDPSettlementPrices
            Case "732" : Return MessageType.LiffeXDPStrategyStandingData
            Case "772" : Return MessageType.LiffeXDPValueAddedParameters
            ' Matching is exact on the whole string, so " 702" or "0702" falls through to
            ' FIXGeneric rather than matching "702".
            Case Else : Return MessageType.FIXGeneric
        End Select
    End Function
End Class
