' Lets a subscription check raise the depth requested for a market. DepthSubscribeAtLeast replaces
' both public fields with MarketUtil.DepthSubscribeAtLeast applied to the requested value and the
' current value.
Imports T4.T4Type

Public Class MarketCheckSubscriptionEventArgs
  Public ReadOnly Market As Market
  Public DepthBuffer As DepthBuffer
  Public DepthLevels As DepthLevels

  Public Sub New(poMarket As Market, ByRef penDepthBuffer As DepthBuffer, ByRef penDepthLevels As DepthLevels)
    Market = poMarket
    DepthBuffer = penDepthBuffer
    DepthLevels = penDepthLevels
  End Sub

  Public Sub DepthSubscribeAtLeast(penBuffer As DepthBuffer, penLevels As DepthLevels)
    DepthBuffer = MarketUtil.DepthSubscribeAtLeast(penBuffer, DepthBuffer)
    DepthLevels = MarketUtil.DepthSubscribeAtLeast(penLevels, DepthLevels)
  End Sub
End Class
