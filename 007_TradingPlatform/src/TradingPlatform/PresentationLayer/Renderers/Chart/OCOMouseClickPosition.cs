 /*
  * Where a mouse click falls against the quote: above, in the spread, below, or with no quote.
  */
 namespace  TradingPlatform.PresentationLayer.Renderers.Chart
{
    public enum OCOMouseClickPosition
    { 
        NoQuote,
        Above,
        Spread,        
        Below
    }
}
