/*
 * Exposes a streamed book-delete message as market data, reading its timestamp and order reference
 * from the wrapped message on each access.
 */
using SelmeRen.Streamer.Message.Marketdata;

namespace SelmeRen.API.Models.MarketData;

public class SelmeRenBookDelete : SelmeRenMarketData
{
    private readonly BookDelete bookDelete;
    
    public long? Timestamp => this.bookDelete.Timestamp;
    public string OrderReference => this.bookDelete.OrderReference;
    
    public SelmeRenBookDelete(BookDelete bookDelete) : base(bookDelete)
    {
        this.bookDelete = bookDelete;
    }
}
