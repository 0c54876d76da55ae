''' <summary>
''' Callback signatures for login, account, order-send and market-list results, each receiving one
''' matching argument object.
''' </summary>
Public Delegate Sub OnLoginResponse(ByVal e As LoginResponseEventArgs)
Public Delegate Sub OnAccountComplete(ByVal e As AccountCompleteEventArgs)
Public Delegate Sub OnOrderSend(ByVal e As OrderSendEventArgs)
Public Delegate Sub OnMarketListComplete(ByVal e As MarketListEventArgs)
