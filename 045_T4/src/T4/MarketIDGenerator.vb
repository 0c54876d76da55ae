' Written for the build: MarketIDGenerator is called by MarketUtil and 072 (Market.vb) but defined in
' no part. MonthToString gives the futures month code. The market-ID parser (New(MarketID) with
' ExchangeID, ContractID, Legs, Error) is called by 072 to recognise a spread market ID; the layout
' of T4 market IDs is not known from the repo, so no ID is recognised: Error says so, and the caller
' falls back to its contract lookup, as for any ID that is not a spread.
Namespace T4
    Public Class MarketIDGenerator
        Private Shared ReadOnly msMonthCodes As String = "FGHJKMNQUVXZ"

        ''' <summary>The futures month code of a month 1-12 (F = January ... Z = December).</summary>
        Public Shared Function MonthToString(piMonth As Integer) As String
            If piMonth < 1 OrElse piMonth > 12 Then Throw New ArgumentOutOfRangeException(NameOf(piMonth))
            Return msMonthCodes(piMonth - 1).ToString()
        End Function

        Public Class Leg
            Public ExpiryDate As Integer
            Public ContractType As ContractType
        End Class

        Public ReadOnly MarketID As String
        Public ReadOnly ExchangeID As String = ""
        Public ReadOnly ContractID As String = ""
        Public ReadOnly Legs As New List(Of Leg)
        Public ReadOnly [Error] As String

        Public Sub New(psMarketID As String)
            MarketID = psMarketID
            [Error] = String.Format("MarketIDGenerator: market ID [{0}] not recognised (the market ID layout is not known to this build)", psMarketID)
        End Sub
    End Class
End Namespace
