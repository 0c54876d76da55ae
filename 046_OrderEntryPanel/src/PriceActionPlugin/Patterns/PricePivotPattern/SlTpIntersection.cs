/*
 * Intersection result. None is -1, so the default value 0 is SlIntersected, not None.
 */
namespace PriceActionPlugin.Patterns.PricePivotPattern;

internal enum SlTpIntersection
{
    None = -1,
    SlIntersected = 0,
    TpIntersected = 1
}
