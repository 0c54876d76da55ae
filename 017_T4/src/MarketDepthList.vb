' Wraps the depth lines of one side of a market depth message and turns single lines into
' PriceVolume values tied to the market, read by position or by price.
Imports T4.Messages

Friend Class MarketDepthList
       Private ReadOnly moMarket As Market
       Private ReadOnly moList As List(Of MsgRTDMarketDepth.DepthLine)

       Friend Sub New(ByVal poMarket As Market, _
                      ByVal poList As List(Of MsgRTDMarketDepth.DepthLine))
           moMarket = poMarket
           moList = poList
       End Sub

       Function GetByIndex(ByVal index As Integer) As PriceVolume
           Dim loDL As MsgRTDMarketDepth.DepthLine

           ' Uses the List indexer, so an index outside 0 to Count-1 throws rather than returning
           ' Nothing. A Nothing line yields Nothing.
           loDL = moList.Item(index)

           If loDL Is Nothing Then

               GetByIndex = Nothing

           Else

               GetByIndex = New PriceVolume(moMarket, loDL.Price, loDL.Volume, loDL.NumOfOrders, loDL.ImpliedPriceType)

           End If

       End Function

       <Obsolete("This method is very inefficient.")>
       Public Function GetByPrice(ByVal poPrice As Price) As PriceVolume
           ' Scans lines in order and returns the first one whose price equals poPrice, or Nothing
           ' when none match.
           For Each DepthLine In moList
               If DepthLine IsNot Nothing AndAlso DepthLine.Price.Equals(poPrice) Then
                   GetByPrice = New PriceVolume(moMarket, DepthLine.Price, DepthLine.Volume, DepthLine.NumOfOrders, DepthLine.ImpliedPriceType)
                   Exit Function
               End If
           Next
           GetByPrice = Nothing
       End Function

       Public ReadOnly Property Count As Integer
           Get
               Count = moList.Count
           End Get
       End Property

End Class
