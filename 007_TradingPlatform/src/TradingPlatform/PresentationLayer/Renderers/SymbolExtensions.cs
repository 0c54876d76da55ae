/*
 * Price-text helpers for chart and DOM views, plus a check for whether a symbol can roll over.
 * When the model turns on a custom tick size, both FormatPrice overloads round to that tick and
 * format with its precision. The DOM overload then trims leading digits with CutPrice when the
 * model asks for it.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Model;

namespace TradingPlatform.PresentationLayer.Renderers;

public static class SymbolExtensions
{
    public static string FormatPrice(this Symbol symbol, double price, ChartMvcModel model)
    {
        if (model.UseCustomTickSize)
        {
            // Rounding first makes the text show a price on the custom grid before it is formatted
            // with that tick and precision.
            price = symbol.RoundPriceToTickSize(price, model.CustomTickSize);
            return symbol.FormatPrice(price, new VariableTick(model.CustomTickSize, 1.0, model.CustomTickSizePrecision));
        }

        return symbol.FormatPrice(price);
    }

    public static string FormatPrice(this Symbol symbol, double price, DOMDataModelBase model)
    {
        string text;
        if (model.UseCustomTickSize)
        {
            price = symbol.RoundPriceToTickSize(price, model.CustomTickSize);
            text = symbol.FormatPrice(price, new VariableTick(model.CustomTickSize, 1.0, model.CustomTickSizePrecision));
        }
        else
        {
            text = symbol.FormatPrice(price);
        }

        // Trimming applies only when CutPrice is on and the count is positive.
        if (model.CutPrice && model.CutDigitsCount > 0)
        {
            text = symbol.CutPrice(text, model.CutDigitsCount);
        }

        return text;
    }

    public static string CutPrice(this Symbol symbol, string formattedPrice, int cutDigitsCount)
    {
        if (string.IsNullOrWhiteSpace(formattedPrice) || cutDigitsCount <= 0)
        {
            return formattedPrice;
        }

        // At least the last character is kept, since both this cap and the scan below stop at
        // Length - 1.
        if (cutDigitsCount > formattedPrice.Length - 1)
        {
            cutDigitsCount = formattedPrice.Length - 1;
        }

        int num = 0;
        int num2 = 0;
        bool flag = false;
        // num counts the characters scanned and num2 counts the digits dropped so far. Digits
        // inside parentheses are not counted one by one; instead, the closing ')' counts as one.
        for (int i = 0; i < formattedPrice.Length - 1; i++)
        {
            if (num2 == cutDigitsCount)
            {
                break;
            }

            num++;
            char c = formattedPrice[i];
            if (char.IsDigit(c))
            {
                if (!flag)
                {
                    num2++;
                }
            }
            else if (c == '(')
            {
                flag = true;
            }
            else if (c == ')')
            {
                flag = false;
                num2++;
            }
        }

        if (num > formattedPrice.Length - 1)
        {
            num = formattedPrice.Length - 1;
        }
        else if (num < formattedPrice.Length - 1 && !char.IsDigit(formattedPrice[num]))
        {
            num++;
        }

        return formattedPrice.Substring(num);
    }

    public static bool IsAllowedForRollover(this Symbol symbol)
    {
        if (symbol == null)
        {
            return false;
        }

        // A symbol that has a trading symbol is judged by that symbol instead.
        Symbol tradingSymbol = symbol.GetTradingSymbol();
        if (tradingSymbol != null)
        {
            return tradingSymbol.IsAllowedForRollover();
        }

        // Otherwise only futures with a set expiration qualify, and they also need either an
        // underlier id or a root.
        if (symbol.SymbolType != SymbolType.Futures || (symbol.ExpirationDate == DateTime.MinValue))
        {
            return false;
        }

        if (!string.IsNullOrEmpty(symbol.UnderlierId))
        {
            return true;
        }

        if (!string.IsNullOrEmpty(symbol.Root))
        {
            return true;
        }

        return false;
    }
}
