''' <summary>
''' Translates between the one-character message type codes of ICE Impact messages and the program's
''' MessageType enum, in both directions. Decoding needs a MessageVersion because three codes (V, Y
''' and q) name different messages on TCP than on any other version. Encoding also accepts a
''' version, but it chooses the code from the type alone. Both methods are shared and keep no state,
''' so they can be called in any order. Codes the decoder does not list come back as
''' MessageType.Heartbeat, and types the encoder does not list come back as an empty string.
''' </summary>
Public Class ICEImpact
    ''' <summary>
    ''' Tells the decoder which feed a message came from. Only TCP is ever tested for, so Unknown
    ''' and MULTICAST always decode the same way.
    ''' </summary>
    Public Enum MessageVersion
        Unknown
        TCP
        MULTICAST
    End Enum
    ''' <summary>
    ''' Maps a code to its MessageType by an exact match of the whole string against the cases
    ''' below, so only one-character strings can match. For example, "V" gives
    ''' ICEImpactAddModifyOptionOrder with TCP but ICEImpactIntervalPriceLimits with MULTICAST or
    ''' Unknown.
    ''' </summary>
    Public Shared Function GetMessageTypeFromICEMessageTypeCode(ByVal psType As String, ByVal penVersion As MessageVersion) As MessageType
        ' The list gives uppercase and lowercase letters different results: "B" is a product
        ' definition response, while "b" is a special field message. The cases are not in strict
        ' order, so check the whole list before adding a code.
        Select Case psType
            Case "0" : Return MessageType.ICEImpactFixingIndicativePrice
            Case "1" : Return MessageType.ICEImpactLogin
            Case "2" : Return MessageType.ICEImpactProductDefintion
            Case "3" : Return MessageType.ICEImpactMarketDataByMarketType
            Case "4" : Return MessageType.ICEImpactMarketDataByMarketID
            Case "5" : Return MessageType.ICEImpactDebug
            Case "6" : Return MessageType.ICEImpactLogoutRequest
            Case "7" : Return MessageType.ICEImpactHistoricalReplay
            Case "8" : Return MessageType.ICEImpactHistoricalReplayResponse
            Case "9" : Return MessageType.ICEImpactNewFuturesStrategyDefinition
            Case "A" : Return MessageType.ICEImpactLoginResponse
            Case "B" : Return MessageType.ICEImpactProductDefinitionResponse
            Case "C" : Return MessageType.ICEImpactMarketSnapshot
            Case "D" : Return MessageType.ICEImpactMarketSnapshotOrder
            Case "E" : Return MessageType.ICEImpactAddModifyOrder
            Case "F" : Return MessageType.ICEImpactDeleteOrder
            Case "G" : Return MessageType.ICEImpactTrade
            Case "H" : Return MessageType.ICEImpactInvestigatedTrade
            Case "I" : Return MessageType.ICEImpactCancelledTrade
            Case "J" : Return MessageType.ICEImpactMarketStatistics
            Case "K" : Return MessageType.ICEImpactMarketStateChange
            Case "L" : Return MessageType.ICEImpactSystemText
            Case "M" : Return MessageType.ICEImpactOpenInterest
            Case "N" : Return MessageType.ICEImpactOpenPrice
            Case "O" : Return MessageType.ICEImpactSettlementPrice
            Case "P" : Return MessageType.ICEImpactDebugResponse
            Case "Q" : Return MessageType.ICEImpactHeartbeat
            Case "S" : return MessageType.ICEImpactErrorResponse
            Case "T" : Return MessageType.ICEImpactMessageBundleMarker
            Case "U" : Return MessageType.ICEImpactNewOptionStrategyDefinition
            ' TCP gets the option order meaning. Every other version, including Unknown, gets the
            ' interval price limits meaning.
            Case "V"
                If penVersion = MessageVersion.TCP Then
                    Return MessageType.ICEImpactAddModifyOptionOrder
                Else
                    Return MessageType.ICEImpactIntervalPriceLimits
                End If
            Case "W" : Return MessageType.ICEImpactOptionTrade
            ' Same split as "V": TCP gives the cancelled option trade, and any other version gives
            ' the spot market trade.
            Case "Y"
                If penVersion = MessageVersion.TCP Then
                    Return MessageType.ICEImpactCancelledOptionTrade
                Else
                    Return MessageType.ICEImpactSpotMarketTrade
                End If
            Case "Z" : Return MessageType.ICEImpactFragmentWrapperMessage
            Case "b" : Return MessageType.ICEImpactSpecialFieldMessage
            Case "c" : Return MessageType.ICEImpactClosePrice
            Case "d" : Return MessageType.ICEImpactFuturesStrategyDefinition
            Case "e" : Return MessageType.ICEImpactTransactionEndMarkerForEmptyLastBundleMessage
            Case "f": return MessageType.ICEImpactMarketEvent
            Case "g" : return MessageType.ICEImpactPreOpenPriceIndicator
            Case "i": return MessageType.ICEImpactStripInfo
            Case "l" : return MessageType.ICEImpactNewOptionMarketDefinition
            Case "m" : return MessageType.ICEImpactSnapshotPriceLevel
            Case "n" : return MessageType.ICEImpactIndicativeQuote
            Case "p": Return MessageType.ICEImpactOptionsProductDefinitionResponse
            ' This is the third version-dependent code. Any enum value added to MessageVersion
            ' later would take the non-TCP branch here and in the two cases above.
            Case "q" 
                If penVersion = MessageVersion.TCP Then
                    Return MessageType.ICEImpactMarketSnapshotOptionOrder
                Else
                    Return MessageType.ICEImpactOptionStrategyDefinition
                End If
            Case "r" : return MessageType.ICEImpactDeletePriceLevel
            Case "s" : return MessageType.ICEImpactChangePriceLevel
            Case "t": return MessageType.ICEImpactAddPriceLevel
            Case "u": return MessageType.ICEImpactEndOfDayMarketSummary
            Case "v" : return MessageType.ICEImpactOptionOpenInterest
            Case "w" : return MessageType.ICEImpactOptionSettlementPrice
            Case "z": return MessageType.ICEImpactMarkerIndexPrices
            Case "k": return MessageType.ICEImpactRFQ
            ' Catches the empty string, Nothing (Visual Basic compares it as an empty string),
            ' multi-character input and any letter not listed above. These all decode to the
            ' generic MessageType.Heartbeat, not to ICEImpactHeartbeat, which only "Q" yields, so
            ' callers see an unknown code as a generic heartbeat.
            Case Else
                Return MessageType.Heartbeat
                
        End Select
    End Function

    ''' <summary>
    ''' Reverse lookup from a MessageType to its one-character code. penVersion is never read, so
    ''' each type has one code whatever the feed. The decoder's version split is mirrored by giving
    ''' each version's meaning its own type: for example, ICEImpactAddModifyOptionOrder and
    ''' ICEImpactIntervalPriceLimits both return "V".
    ''' </summary>
    Public Shared function GetICEMessageTypeCodeFromMessageType(penType as MessageType, penVersion As MessageVersion) as string
        Select Case penType
            Case MessageType.ICEImpactLogin
                Return "1"
            Case MessageType.ICEImpactProductDefintion
                Return "2"
            Case MessageType.ICEImpactMarketDataByMarketType
                Return "3"
            Case MessageType.ICEImpactMarketDataByMarketID
                Return "4"
            Case MessageType.ICEImpactDebug
                Return "5"
            Case MessageType.ICEImpactLogoutRequest
                Return "6"
            Case MessageType.ICEImpactHistoricalReplay
                Return "7"
            Case MessageType.ICEImpactHistoricalReplayResponse
                Return "8"
            Case MessageType.ICEImpactNewFuturesStrategyDefinition
                Return "9"
            Case MessageType.ICEImpactLoginResponse
                Return "A"
            Case MessageType.ICEImpactProductDefinitionResponse
                Return "B"
            Case MessageType.ICEImpactMarketSnapshot
                Return "C"
            Case MessageType.ICEImpactMarketSnapshotOrder
                Return "D"
            Case MessageType.ICEImpactAddModifyOrder
                Return "E"
            Case MessageType.ICEImpactDeleteOrder
                Return "F"
            Case MessageType.ICEImpactTrade
                Return "G"
            Case MessageType.ICEImpactInvestigatedTrade
                Return "H"
            Case MessageType.ICEImpactCancelledTrade
                Return "I"
            Case MessageType.ICEImpactMarketStatistics
                Return "J"
            Case MessageType.ICEImpactMarketStateChange
                Return "K"
            Case MessageType.ICEImpactSystemText
                Return "L"
            Case MessageType.ICEImpactOpenInterest
                Return "M"
            Case MessageType.ICEImpactOpenPrice
                Return "N"
            Case MessageType.ICEImpactSettlementPrice
                Return "O"
            Case MessageType.ICEImpactMarketSnapshotOptionOrder
                Return "U"
            ' Returns the same "V" as ICEImpactIntervalPriceLimits further down. Which of the two
            ' a receiver sees depends on the version it passes to the decoder.
            Case MessageType.ICEImpactAddModifyOptionOrder
                Return "V"
            Case MessageType.ICEImpactOptionTrade
                Return "W"
            Case MessageType.ICEImpactMulticastChannelGroups
                Return "X"
            Case MessageType.ICEImpactCancelledOptionTrade
                Return "Y"
            Case MessageType.ICEImpactFragmentWrapperMessage
                Return "Z"
            Case MessageType.ICEImpactDebugResponse
                Return "P"
            ' Encodes to "Q", the code the decoder maps back to this type. The generic
            ' MessageType.Heartbeat has no case here.
            Case MessageType.ICEImpactHeartbeat
                Return "Q"
            Case MessageType.ICEImpactErrorResponse
                Return "S"
            Case MessageType.ICEImpactMessageBundleMarker
                Return "T"
            Case MessageType.ICEImpactNewOptionStrategyDefinition
                Return "U"
            Case MessageType.ICEImpactIntervalPriceLimits
                Return "V"
            ' Shares "Y" with ICEImpactCancelledOptionTrade above; the decoder picks between them
            ' by version.
            Case MessageType.ICEImpactSpotMarketTrade
                Return "Y"
            Case MessageType.ICEImpactSpecialFieldMessage
                Return "b"
            Case MessageType.ICEImpactClosePrice
                Return "c"
            Case MessageType.ICEImpactFixingIndicativePrice
                Return "0"
            Case MessageType.ICEImpactFixingTransition
                Return "3"
            Case MessageType.ICEImpactFixingLockdown
                Return "4"
            Case MessageType.ICEImpactOptionsProductDefinitionResponse
                Return "p"
            Case MessageType.ICEImpactMarketEvent
                Return "f"
            Case MessageType.ICEImpactStripInfo
                Return "i"
            Case MessageType.ICEImpactMarkerIndexPrices
                Return "z"
            Case MessageType.ICEImpactEndOfDayMarketSummary
                Return "u"
            Case MessageType.ICEImpactPreOpenPriceIndicator
                Return "g"
            Case MessageType.ICEImpactOptionOpenInterest
                Return "v"
            Case MessageType.ICEImpactOptionSettlementPrice
                Return "w"
            Case MessageType.ICEImpactSnapshotPriceLevel
                Return "m"
            Case MessageType.ICEImpactIndicativeQuote
                Return "n"
            Case MessageType.ICEImpactAddPriceLevel
                Return "t"
            Case MessageType.ICEImpactChangePriceLevel
                Return "s"
            Case MessageType.ICEImpactDeletePriceLevel
                Return "r"
            Case MessageType.ICEImpactNewOptionMarketDefinition
                Return "l"
            Case MessageType.ICEImpactOptionStrategyDefinition
                Return "q"
            Case MessageType.ICEImpactFuturesStrategyDefinition
                Return "d"
            Case MessageType.ICEImpactTransactionEndMarkerForEmptyLastBundleMessage
                Return "e"
            ' Any type not listed, including MessageType.Heartbeat, yields String.Empty. Callers
            ' should check for an empty result before writing a code into a message.
            Case Else
                Return string.Empty
        End Select
    End Function
End Class
