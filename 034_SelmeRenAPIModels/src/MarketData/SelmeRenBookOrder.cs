/*
 * Wraps a streamed book-order message as market data, passing each field through from the wrapped
 * message on every read; only the side is translated.
 */
using SelmeRen.Streamer.Message.Marketdata;

namespace SelmeRen.API.Models.MarketData;

public class SelmeRenBookOrder : SelmeRenMarketData
{
    private readonly BookOrder bookOrder;

    public long? Timestamp => this.bookOrder.Timestamp;
    public int? Flags => this.bookOrder.Flags;
    public long? LastUpdate => this.bookOrder.LastUpdate;
    public string MarketMakerId => this.bookOrder.MarketMakerId;
    public string OrderId => this.bookOrder.OrderId;
    public string OrderReference => this.bookOrder.OrderReference;
    /// <summary>
    /// Any side value other than BID maps to Sell, so an unexpected or default side reads as Sell.
    /// </summary>
    public SelmeRenSide OrderSide => this.bookOrder.OrderSide == SelmeRen.Streamer.Message.Marketdata.OrderSide.BID 
        ? SelmeRenSide.Buy
        : SelmeRenSide.Sell;
    public double? Price => this.bookOrder.Price;
    public int? Size => this.bookOrder.Size;
    public bool? IsDisplay => this.bookOrder.IsDisplay;
    public ChangeType? OrderChangeType => this.bookOrder.OrderChangeType;
    
    public SelmeRenBookOrder(BookOrder bookOrder) : base(bookOrder)
    {
        this.bookOrder = bookOrder;
    }
}
