/*
 * Evaluates an ExpressionOperandCondition between two operands, each given as a (Previous,
 * Current) pair of comparable values. The ordering and equality conditions look only at the
 * Current values. Contains and NotContains match only when both Current values are strings, so any
 * other type falls through to the default arm and throws NotSupportedException. The three cross
 * conditions compare how the operands related on the Previous values with how they relate on the
 * Current values.
 */
namespace TradingPlatform.PresentationLayer.Plugins;

using System;
using System.Collections.Generic;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.Expressions;

// ReSharper disable once InconsistentNaming
/// <summary>
/// Provides extension methods for checking conditions between operands.
/// </summary>
public static class ExpressionOperandConditionExtensions
{
    /// <summary>
    /// Checks condition between operands.
    /// </summary>
    /// <typeparam name="TValue">Value type.</typeparam>
    /// <param name="condition">Condition to check.</param>
    /// <param name="value1">First composite value.</param>
    /// <param name="value2">Second composite value.</param>
    /// <returns>True if check success otherwise false.</returns>
    public static bool Check<TValue>(this ExpressionOperandCondition condition, (TValue Previous, TValue Current) value1, (TValue Previous, TValue Current) value2) where TValue : IComparable
    {
        // CrossAbove needs the previous relation at or below zero and the current one above it.
        // For example, Previous 5 against 5 and Current 6 against 5 is true, so starting from
        // equality counts as a cross. CrossBelow mirrors this. Cross is true whenever the two raw
        // CompareTo results differ.
        return condition switch
        {
            ExpressionOperandCondition.Greater => value1.Current.CompareTo(value2.Current) > 0,
            ExpressionOperandCondition.GreaterOrEqual => value1.Current.CompareTo(value2.Current) >= 0,
            ExpressionOperandCondition.Less => value1.Current.CompareTo(value2.Current) < 0,
            ExpressionOperandCondition.LessOrEqual => value1.Current.CompareTo(value2.Current) <= 0,
            ExpressionOperandCondition.Equal => EqualityComparer<TValue>.Default.Equals(value1.Current, value2.Current),
            ExpressionOperandCondition.NotEqual => !EqualityComparer<TValue>.Default.Equals(value1.Current, value2.Current),
            ExpressionOperandCondition.Contains when value1.Current is string str1 && value2.Current is string str2 => str1.Contains(str2),
            ExpressionOperandCondition.NotContains when value1.Current is string str1 && value2.Current is string str2 => !str1.Contains(str2),
            ExpressionOperandCondition.Cross => value1.Previous.CompareTo(value2.Previous) != value1.Current.CompareTo(value2.Current),
            ExpressionOperandCondition.CrossBelow => value1.Previous.CompareTo(value2.Previous) >= 0 && value1.Current.CompareTo(value2.Current) < 0,
            ExpressionOperandCondition.CrossAbove => value1.Previous.CompareTo(value2.Previous) <= 0 && value1.Current.CompareTo(value2.Current) > 0,
            _ => throw new NotSupportedException()
        };
    }
}
