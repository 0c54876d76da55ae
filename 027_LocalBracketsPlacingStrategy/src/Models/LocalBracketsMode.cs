/*
 * Two bracket configuration modes: Simple or Advanced, in that order.
 */
namespace LocalBracketsPlacingStrategy.Models;

enum LocalBracketsMode
{
    Simple,
    Advanced
}
