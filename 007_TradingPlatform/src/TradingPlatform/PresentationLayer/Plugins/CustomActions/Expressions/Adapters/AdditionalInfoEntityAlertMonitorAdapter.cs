/*
 * Reads back the parts of an alert from its expression container: entity and field from the left
 * operand of the first expression, and condition and constant value from that expression when it
 * is an AlertMonitorBinaryExpression. Each getter walks the same null-conditional chain to the
 * first expression of the first list and recomputes on every call. A null container, an empty list
 * or a missing expression gives null (CrossAbove for Condition) instead of throwing.
 */
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.Expressions;
using TradingPlatform.PresentationLayer.Plugins.CustomActions.Expressions.Operands;

namespace TradingPlatform.PresentationLayer.Plugins.CustomActions.Expressions.Adapters;

public class AdditionalInfoEntityAlertMonitorAdapter<TEntity> where TEntity : class, IAdditionalInfoEntity
{
    readonly IExpressionContainer expressionContainer;

    public AdditionalInfoEntityAlertMonitorAdapter(IExpressionContainer expressionContainer)
    {
        this.expressionContainer = expressionContainer;
    }

    public TEntity Entity
    {
        get
        {
            var operand = expressionContainer?.ExpressionLists?.FirstOrDefault()?.Expressions?.FirstOrDefault()?.LeftOperand;

            // A left operand of any other type, including one built for a different TEntity,
            // yields null here.
            if (operand is not AdditionalInfoEntityOperand<TEntity> entityOperand)
            {
                return null;
            }

            return entityOperand.Entity;
        }
    }

    public string Parameter
    {
        get
        {
            var operand = expressionContainer?.ExpressionLists?.FirstOrDefault()?.Expressions?.FirstOrDefault()?.LeftOperand;

            if (operand is not AdditionalInfoEntityOperand<TEntity> entityOperand)
            {
                return null;
            }

            return entityOperand.Field;
        }
    }

    public ExpressionOperandCondition Condition
    {
        get
        {
            if (expressionContainer?.ExpressionLists?.FirstOrDefault()?.Expressions?.FirstOrDefault() is not AlertMonitorBinaryExpression binaryExpression)
            {
                return ExpressionOperandCondition.CrossAbove;
            }

            return binaryExpression.Condition;
        }
    }

    public object Value
    {
        get
        {
            var a = (expressionContainer?.ExpressionLists?.FirstOrDefault()?.Expressions?.FirstOrDefault() as AlertMonitorBinaryExpression)?.RightOperand;

            // Only these four constant operand types are unboxed; any other right operand, or a
            // first expression that is not binary, gives null.
            switch (a)
            {
                case CustomDoubleOperand cdo:
                    return cdo.Value;
                case CustomIntegerOperand cio:
                    return cio.Value;
                case CustomStringOperand cso:
                    return cso.Value;
                case CustomDateTimeOperand cdto:
                    return cdto.Value;
                default:
                    return null;
            }
        }
    }
}
