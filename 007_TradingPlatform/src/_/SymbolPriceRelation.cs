/*
 * Prefills a double setting with the selected symbol's current price when a parent setting
 * changes. OnParentChanged reads the symbol and the field, leaves alone any value that no longer
 * equals Minimum, and then either copies the current price at once or starts LoadPrice in the
 * background. LoadPrice waits through WaitForCurrentPrice for a matching market event or for five
 * seconds. The only shared state is the cancellation source, which lets a newer request cancel an
 * older wait.
 */
using System;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace 난;

internal class SymbolPriceRelation : SettingItemRelation
{
    private readonly string[] parentNames;
    private CancellationTokenSource priceRequestCancellation;

    public SymbolPriceRelation(params string[] parentNames)
        : base(parentNames.ToDictionary(name => name, name => Enumerable.Empty<object>()), (SettingItemRelationDelegate)null)
    {
        this.parentNames = parentNames;
        RelationDelegate = OnParentChanged;
    }

    private bool OnParentChanged(SettingItemRelationParameters parameters)
    {
        // Changes from items that are not parents are ignored, and so are dependents that are not
        // double items.
        if (!parentNames.Contains(parameters.ChangedItem.Name) || parameters.DependentItem is not SettingItemDouble priceItem)
        {
            return false;
        }

        var parentItems = parameters.RelationValuesByParentItem.Keys;
        var symbol = parentItems.GetValue<Symbol>([g.qf.낰냋()]);
        var field = parentItems.GetValue<string>([g.qf.낰낟()]);

        // Only a value still equal to Minimum is overwritten; any other value is kept and true is
        // returned.
        if (!priceItem.Value.Equals(priceItem.Minimum))
        {
            return true;
        }

        // The value is reset before the symbol check, so with no symbol selected it ends at 0.
        priceItem.Value = 0d;
        if (symbol == null)
        {
            return false;
        }

        // An empty field counts as a price field and uses the symbol's own HistoryType. The other
        // four names are mapped through GetHistoryType.
        bool isPriceField = string.IsNullOrEmpty(field)
            || field == g.qf.낰냆()
            || field == g.qf.낰냘()
            || field == g.qf.낰날()
            || field == g.qf.낰남();

        if (isPriceField)
        {
            priceItem.DecimalPlaces = double.IsNaN(symbol.TickSize) ? 5 : CoreMath.GetValuePrecision((decimal)symbol.TickSize);
            var historyType = string.IsNullOrEmpty(field) ? symbol.HistoryType : GetHistoryType(field);
            double price = symbol.GetCurrentPrice(historyType);
            if (!double.IsNaN(price))
            {
                priceItem.Value = price;
            }
            else
            {
                // Any earlier background load is cancelled first, so a slow reply for a previous
                // selection cannot overwrite the newer one.
                priceRequestCancellation?.Cancel();
                priceRequestCancellation?.Dispose();
                priceRequestCancellation = new CancellationTokenSource();
                var token = priceRequestCancellation.Token;
                Task.Run(() => LoadPrice(priceItem, symbol, historyType, token), token);
            }
        }
        else
        {
            priceItem.Minimum = priceItem.Increment = 1e-08;
            priceItem.DecimalPlaces = 8;
        }

        return false;
    }

    private void LoadPrice(SettingItemDouble priceItem, Symbol symbol, HistoryType historyType, CancellationToken token)
    {
        string originalText = priceItem.Text;
        try
        {
            // The label carries a localized suffix while waiting. The finally block restores the
            // saved text whether the wait succeeds, fails or is cancelled.
            priceItem.Text = string.Concat(priceItem.Text, g.qf.냯(), loc._(g.qf.냣냗(), null, g.qf.냣냿()), g.qf.냬());
            double price = WaitForCurrentPrice(symbol, historyType, token);
            if (!token.IsCancellationRequested && !double.IsNaN(price))
            {
                priceItem.Value = price;
            }
        }
        catch (Exception ex)
        {
            Core.Instance.Loggers.Log(ex);
        }
        finally
        {
            priceItem.Text = originalText;
        }
    }

    private double WaitForCurrentPrice(Symbol symbol, HistoryType historyType, CancellationToken token)
    {
        using var priceReceived = new ManualResetEventSlim(false, 0);

        QuoteHandler onQuote = (s, quote) => priceReceived.Set();
        LastHandler onLast = (s, last) => priceReceived.Set();
        MarkHandler onMark = (s, mark) => priceReceived.Set();
        // Day bars signal only once the current price is no longer NaN, because a bar alone may
        // not make it available.
        DayBarHandler onDayBar = (s, dayBar) =>
        {
            if (double.IsNaN(symbol.GetCurrentPrice(historyType)))
            {
                return;
            }

            priceReceived.Set();
        };

        switch (historyType)
        {
            case HistoryType.Last:
                symbol.NewLast += onLast;
                break;
            case HistoryType.Mark:
                symbol.NewMark += onMark;
                break;
            default:
                symbol.NewQuote += onQuote;
                break;
        }
        symbol.NewDayBar += onDayBar;

        try
        {
            // A timeout is not an error: the price is read anyway and may still be NaN.
            // Cancellation throws from Wait, lands in the catch and returns NaN.
            priceReceived.Wait(TimeSpan.FromSeconds(5), token);
            return symbol.GetCurrentPrice(historyType);
        }
        catch (Exception ex)
        {
            Core.Instance.Loggers.Log(ex);
            return double.NaN;
        }
        finally
        {
            switch (historyType)
            {
                case HistoryType.Last:
                    symbol.NewLast -= onLast;
                    break;
                case HistoryType.Mark:
                    symbol.NewMark -= onMark;
                    break;
                default:
                    symbol.NewQuote -= onQuote;
                    break;
            }
            symbol.NewDayBar -= onDayBar;
        }
    }

    private static HistoryType GetHistoryType(string field)
    {
        if (field == g.qf.낰냆())
        {
            return HistoryType.Bid;
        }

        if (field == g.qf.낰냘())
        {
            return HistoryType.Ask;
        }

        if (field == g.qf.낰남())
        {
            return HistoryType.Mark;
        }

        // Any field other than the three matched above, including g.qf.낰날(), maps to Last.
        return HistoryType.Last;
    }
}
