''' <summary>
''' Holds display and pricing options, each starting at the default given on its declaration.
''' Callers set the properties and public fields directly; nothing validates them or signals that
''' they changed.
''' </summary>
Friend Class Settings
    Public Property ServerType As APIServerType = APIServerType.Production
    Public Property ContractDisplay As ContractDisplayMode = ContractDisplayMode.FN1
    Public Property ExpiryDisplay As ExpiryDisplayMode = ExpiryDisplayMode.Auto
    Public LastTradeSpd As Boolean = False
    Public LastTradeTotalVolume As Boolean = True
    Public ImpliedPriceDisplay As ImpliedPriceType = ImpliedPriceType.MidMarket
    Public TradeSummary As Boolean = True
    Public UseHeldSettlement As Boolean = False
    Public UseImpliedSettlement As Boolean = False
    Public ReferencePrice As UseReferencePrice = UseReferencePrice.MidSettlement
End Class
