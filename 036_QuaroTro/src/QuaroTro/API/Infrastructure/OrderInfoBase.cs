/*
 * Stores the market info each order request is built for; it is set once in the constructor and is
 * read-only afterwards.
 */
namespace QuaroTro.API.Infrastructure;

internal abstract class OrderInfoBase
{
    private readonly MarketInfo syminfo_Field;

    public MarketInfo SymbolInfo => syminfo_Field;

    public OrderInfoBase(MarketInfo syminfo)
    {
        syminfo_Field = syminfo;
    }
}
