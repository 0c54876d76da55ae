/*
 * Predicates that decide whether an operand may appear on the left or right of an expression,
 * judged by its side restriction, operand type, data type and, optionally, its group.
 */
using System;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.Expressions;

namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers.ExpressionControllers.Extensions;

public static class ExpressionOperandExtensions
{
    /// <summary>
    /// Only operands restricted to the right side are excluded.
    /// </summary>
    public static Boolean IsSuitableForLeftSide(this IExpressionOperand operand)
    {
        return operand.OperandSide != ExpressionOperandSide.Right;
    }

    /// <summary>
    /// The group is compared with string ==, so a null group matches only operands whose Group is
    /// null.
    /// </summary>
    public static Boolean IsSuitableForLeftSide(this IExpressionOperand operand, String group)
    {
        if (operand.Group == group)
        {
            return operand.IsSuitableForLeftSide();
        }
        return false;
    }

    /// <summary>
    /// The right side needs a plain Operand type, a side other than Left and an exactly equal data
    /// type.
    /// </summary>
    public static Boolean IsSuitableForRightSide(this IExpressionOperand operand, ExpressionOperandDataType dataType)
    {
        if (operand.OperandType == ExpressionOperandType.Operand && operand.OperandSide != ExpressionOperandSide.Left)
        {
            return operand.DataType == dataType;
        }
        return false;
    }

    /// <summary>
    /// Like the overload above, but the operand type must equal the given one; this lets
    /// ChangeLeftOperand pair a Unary left operand with Unary candidates.
    /// </summary>
    public static Boolean IsSuitableForRightSide(this IExpressionOperand operand, ExpressionOperandDataType dataType, ExpressionOperandType operandType)
    {
        if (operand.OperandType == operandType && operand.OperandSide != ExpressionOperandSide.Left)
        {
            return operand.DataType == dataType;
        }
        return false;
    }

    public static Boolean IsSuitableForRightSide(this IExpressionOperand operand, ExpressionOperandDataType dataType, String group)
    {
        if (operand.Group == group)
        {
            return operand.IsSuitableForRightSide(dataType);
        }
        return false;
    }
}
