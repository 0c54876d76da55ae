/*
 * Bar drawing styles: candle or bar. Candle is the default value.
 */
namespace QuoteBoardPanel.Models;

internal enum BarStyle
{
    Candle,
    Bar
}
