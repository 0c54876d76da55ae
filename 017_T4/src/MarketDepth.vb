' Presents one depth message for a market as bid and offer lists, best prices, mode and change
' details. The message field is read-only, and the cached lists and best prices are built on first
' access and never reset, so an instance is a fixed snapshot and a new message needs a new
' instance. The two-argument constructor builds an empty placeholder that still carries the market
' ID.
Imports T4.Messages

Friend Class MarketDepth
       Private ReadOnly moRTDServer As RTD
       Private ReadOnly moMarket As Market

       Private moBids As MarketDepthList
       Private moOffers As MarketDepthList

       Private ReadOnly moDepth As MsgRTDMarketDepth
	Private ReadOnly mbEmptyDepth As Boolean

       Private moBestBid As PriceVolume
       Private moBestOffer As PriceVolume

       Friend Sub New(ByVal poRTDServer As RTD, ByVal poMarket As Market)

           moRTDServer = poRTDServer
           moMarket = poMarket
           moDepth = New MsgRTDMarketDepth
           mbEmptyDepth = True
           ' Copies the market's ID into the blank message so the placeholder still names its
           ' market.
           moDepth.MarketID = poMarket.MarketID

       End Sub

       Friend Sub New(ByVal poRTDServer As RTD, ByVal poMarket As Market, ByVal poMessage As MsgRTDMarketDepth)
           moRTDServer = poRTDServer
           moMarket = poMarket
           moDepth = poMessage
           mbEmptyDepth = False

       End Sub

       Public ReadOnly Property RTDServer As RTD

           Get
               RTDServer = moRTDServer
           End Get
       End Property

       Public ReadOnly Property Age As Decimal
           Get
               ' A placeholder reports an age of zero instead of the blank message's tag age.
               If mbEmptyDepth Then
                   Age = 0
               Else
                   Age = moDepth.TagAge
               End If
           End Get
       End Property

       Public ReadOnly Property Market As Market

           Get
               Market = moMarket
           End Get
       End Property

       Public ReadOnly Property Time As Date
           Get
               Time = moDepth.Time
           End Get
       End Property


       Public ReadOnly Property Mode() As MarketMode
           Get
               Mode = moDepth.GetMode.Mode
           End Get
       End Property


       Public ReadOnly Property Flags() As MarketFlags2
           Get
               Flags = moDepth.GetMode.Flags
           End Get
       End Property

       Public ReadOnly Property Bids As MarketDepthList
           Get
               ' Built once from the message's bid lines and reused on every later read.
               If moBids Is Nothing Then
                   moBids = New MarketDepthList(Me.Market, moDepth.GetDepth.Bids)
               End If
               Return moBids
           End Get
       End Property

       Public ReadOnly Property Offers As MarketDepthList
           Get
               If moOffers Is Nothing Then
                   moOffers = New MarketDepthList(Me.Market, moDepth.GetDepth.Offers)
               End If
               Return moOffers
           End Get
       End Property


       Public ReadOnly Property BestBid As PriceVolume
           Get
               ' The first bid line is taken as best. With no bids, Count is 0 and a default
               ' PriceVolume is cached instead of Nothing, so DisplayBestBidString can still read
               ' its Price.
               If moBestBid Is Nothing Then
                   If Bids.Count > 0 Then
                       moBestBid = Bids.GetByIndex(0)
                   Else
                       moBestBid = New PriceVolume
                   End If
               End If

               Return moBestBid
           End Get
       End Property

       Public ReadOnly Property BestOffer As PriceVolume
           Get
               ' Follows the same rule for offers: the first line, or a default PriceVolume when
               ' there are none.
               If moBestOffer Is Nothing Then
                   If Offers.Count > 0 Then
                       moBestOffer = Offers.GetByIndex(0)
                   Else
                       moBestOffer = New PriceVolume
                   End If
               End If

               Return moBestOffer
           End Get
       End Property

       Public ReadOnly Property ChangeBuffer As DepthBuffer
           Get
               Return moDepth.ChangeBuffer
           End Get
       End Property

       Public ReadOnly Property ChangeLevel As DepthLevels
           Get
               Return moDepth.ChangeLevel
           End Get
       End Property

       Public ReadOnly Property DisplayBestBidString As String
           Get
               ' Formats the best bid's price with the market's display rules through
               ' Price.ToDisplay.
               Return Price.ToDisplay(Me.Market, Me.DisplayBestBid.Price)
           End Get
       End Property

       Public ReadOnly Property DisplayBestBid As PriceVolume
           Get
               Return BestBid
           End Get
       End Property

       Public ReadOnly Property DisplayBestOfferString As String
           Get
               Return Price.ToDisplay(Me.Market, Me.DisplayBestOffer.Price)
           End Get
       End Property

       Public ReadOnly Property DisplayBestOffer As PriceVolume
           Get
               Return BestOffer
           End Get
       End Property
   End Class
