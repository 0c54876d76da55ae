/*
 * Price action kinds: none or breakout. None is the default value.
 */
namespace PriceActionPlugin;

public enum ActionType
{
    None,
    Breakout
}
