/*
 * Bracket distance units, shown as ticks, percent or no label.
 */
namespace LocalBracketsPlacingStrategy.Models;

enum LocalBracketsMeasurement
{
    Offset,
    Percentage,
    Absolute
}
