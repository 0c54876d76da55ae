/*
 * Splits a price string into a leading part and a trailing part of two or three characters, chosen
 * by how many characters follow the decimal separator, and holds a set of fixed message strings
 * read once through loc._.
 */
namespace FxCellPanel
{
    using TradingPlatform.BusinessLayer;

    internal static class Utils
    {
        public static string[] PriceParcer(string value)
        {
            var result = new string[2];
            // Counts the characters after the comma if there is one, else after the dot; with
            // neither, IndexOf gives -1 and the count becomes the whole length.
            var countOfSymbolsAfterDividingSymbol = value.Contains(',') ? value.Length - value.IndexOf(',') - 1 : value.Length - value.IndexOf('.') - 1;
            if (value.Length > 3)
            {
                // An even count takes two characters for the tail and an odd count takes three:
                // "1.2345" gives "1.23" and "45", while "1.23456" gives "1.23" and "456".
                if (countOfSymbolsAfterDividingSymbol % 2 == 0)
                {
                    result[0] = value[..^2];
                    result[1] = value[^2..];
                }
                else
                {
                    result[0] = value[..^3];
                    result[1] = value[^3..];
                }
            }
            else
            {
                // Strings of three characters or fewer are not split, and the tail is empty.
                result[0] = value;
                result[1] = "";
            }

            return result;
        }
    }

    public static class Const
    {
        public static readonly string TRADING_LOCKED_MESSAGE = loc._("Trading is locked");
        public static readonly string TRADING_NOT_ALLOWED_MESSAGE = loc._("Trading is not allowed");
        public static readonly string NO_CONNECTION_MESSGAE = loc._("No connection");
        public static readonly string NOT_ASSIGNED = loc._("N/A");
        public static readonly string ConfirmationSettingName = loc._("ConfirmOrderPlacement");
    }
}
