/*
 * Filters the factory's operand conditions down to those allowed for a data type; with no data
 * type given, every condition passes.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.Expressions;

namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers.ExpressionControllers.Extensions;

public static class ExpressionFactoryExtensions
{
    public static IEnumerable<ExpressionOperandCondition> GetAvailableConditions(this IExpressionModelFactory factory, ExpressionOperandDataType? dataTypeFilter = default(ExpressionOperandDataType?))
    {
        IEnumerable<ExpressionOperandCondition> availableOperandConditions = factory.GetAvailableOperandConditions();
        // ToList materializes the result, so the filter runs once per call rather than on each
        // enumeration.
        return availableOperandConditions.Where((ExpressionOperandCondition x) => IsConditionAllowed(x, dataTypeFilter)).ToList();
    }

    private static Boolean IsConditionAllowed(ExpressionOperandCondition condition, ExpressionOperandDataType? dataTypeFilter)
    {
        if (!dataTypeFilter.HasValue)
        {
            return true;
        }
        // Ranges use unsigned subtraction: (uint)(condition - 8) <= 2 holds only for values 8 to
        // 10, because smaller values wrap to large numbers (5 - 8 becomes 4294967293). String
        // rejects 0–3 and 8–10, DateTime rejects 6–7 and 8–10, and Double, Integer and Long reject
        // 6–7. Any other data type allows every condition.
        switch (dataTypeFilter.Value)
        {
            default:
                return true;
            case ExpressionOperandDataType.String:
                if ((uint)condition <= 3u || (uint)(condition - 8) <= 2u)
                {
                    return false;
                }
                break;
            case ExpressionOperandDataType.DateTime:
                if ((uint)condition - 6u <= 1u || (uint)(condition - 8) <= 2u)
                {
                    return false;
                }
                break;
            case ExpressionOperandDataType.Double:
            case ExpressionOperandDataType.Integer:
            case ExpressionOperandDataType.Long:
                if ((uint)condition - 6u <= 1u)
                {
                    return false;
                }
                break;
        }
        return true;
    }
}
