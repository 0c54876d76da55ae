/*
 * Enumerates the two close-quantity choices: Initial or WholePosition.
 */
namespace LocalBracketsPlacingStrategy.Models;

enum LocalBracketsCloseQuantity
{
    Initial,
    WholePosition
}
