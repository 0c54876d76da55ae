/*
 * An expression operand exposing a read-only value of type T.
 */
namespace ScreenerPanel.Models;

internal interface ICustomExpressionOperand<T>
{
    T Value { get; }
}
