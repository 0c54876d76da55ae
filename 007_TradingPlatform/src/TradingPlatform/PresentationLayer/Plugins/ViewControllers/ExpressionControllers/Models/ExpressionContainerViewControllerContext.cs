/*
 * A mutable holder of state shared by the expression editors: the model factory, the operands
 * offered for selection, and a function that creates an ExpressionBuilder for an expression.
 */
using System;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.Expressions;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers.ExpressionControllers.Builders;

namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers.ExpressionControllers.Models;

public class ExpressionContainerViewControllerContext
{
    private IExpressionModelFactory factory;
    private IList<IExpressionOperand> availableOperands;

    private Func<IExpression, ExpressionBuilder> expressionBuilderFactory;

    /// <summary>
    /// ExpressionBuilder reads this for allowed conditions and main settings, so it must be set
    /// before a builder changes operands.
    /// </summary>
    public IExpressionModelFactory Factory
    {
        get
        {
            return factory;
        }
        set
        {
            factory = value;
        }
    }

    /// <summary>
    /// ExpressionBuilder.ChangeLeftOperand filters this list for right-side candidates, so it must
    /// be non-null before operands are changed.
    /// </summary>
    public IList<IExpressionOperand> AvailableOperands
    {
        get
        {
            return availableOperands;
        }
        set
        {
            availableOperands = value;
        }
    }

    public Func<IExpression, ExpressionBuilder> ExpressionBuilderFactory
    {
        get
        {
            return expressionBuilderFactory;
        }
        set
        {
            expressionBuilderFactory = value;
        }
    }
}
