/*
 * Holds one binary expression being edited and keeps it consistent as its operands change.
 * ChangeLeftOperand stores a clone of the new left operand and resets the condition if the new
 * data type does not allow it. It then picks, keeps or clears the right operand, while
 * ChangeRightOperand simply stores a clone of the chosen right one. Both finish by raising
 * NeedRepopulate, and OperandSettingChangeHandler raises it only when an edited setting is one of
 * the operand's main settings. The shared Context supplies the model factory and the operands to
 * choose from, and subclasses supply Settings and Build and can override how the right operand is
 * picked.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.Expressions;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers.ExpressionControllers.Extensions;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers.ExpressionControllers.Models;

namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers.ExpressionControllers.Builders;

public abstract class ExpressionBuilder : ICustomizable
{
    public const String LEFT_OPERAND_TYPE_SI = "LeftOperandType";
    public const String CONDITIONS_SI = "Conditions";
    public const String RIGHT_OPERAND_TYPE_SI = "RightOperandType";

    /// <summary>
    /// Null when the constructor was given an expression that is not an IBinaryExpression; the
    /// operand methods then fail as soon as they touch it.
    /// </summary>
    private readonly IBinaryExpression expression;

    protected readonly ExpressionContainerViewControllerContext Context;

    private EventHandler needRepopulate;

    private EventHandler removed;

    public IBinaryExpression Expression
    {
        get
        {
            return expression;
        }
    }

    public abstract IList<SettingItem> Settings { get; set; }

    /// <summary>
    /// The custom accessors update the delegate field with a compare-exchange loop. Each pass
    /// combines against the value read last and retries if another thread replaced the field in
    /// between, so concurrent subscribe or unsubscribe calls are not lost.
    /// </summary>
    public event EventHandler NeedRepopulate
    {
        add
        {
            EventHandler eventHandler = needRepopulate;
            EventHandler eventHandler2;
            do
            {
                eventHandler2 = eventHandler;
                EventHandler value2 = (EventHandler)Delegate.Combine(eventHandler2, value);
                eventHandler = System.Threading.Interlocked.CompareExchange(ref needRepopulate, value2, eventHandler2);
            }
            while ((Object)eventHandler != eventHandler2);
        }
        remove
        {
            EventHandler eventHandler = needRepopulate;
            EventHandler eventHandler2;
            do
            {
                eventHandler2 = eventHandler;
                EventHandler value2 = (EventHandler)Delegate.Remove(eventHandler2, value);
                eventHandler = System.Threading.Interlocked.CompareExchange(ref needRepopulate, value2, eventHandler2);
            }
            while ((Object)eventHandler != eventHandler2);
        }
    }

    /// <summary>
    /// Uses the same compare-exchange subscribe loop as NeedRepopulate; OnRemoved raises it.
    /// </summary>
    public event EventHandler Removed
    {
        add
        {
            EventHandler eventHandler = removed;
            EventHandler eventHandler2;
            do
            {
                eventHandler2 = eventHandler;
                EventHandler value2 = (EventHandler)Delegate.Combine(eventHandler2, value);
                eventHandler = System.Threading.Interlocked.CompareExchange(ref removed, value2, eventHandler2);
            }
            while ((Object)eventHandler != eventHandler2);
        }
        remove
        {
            EventHandler eventHandler = removed;
            EventHandler eventHandler2;
            do
            {
                eventHandler2 = eventHandler;
                EventHandler value2 = (EventHandler)Delegate.Remove(eventHandler2, value);
                eventHandler = System.Threading.Interlocked.CompareExchange(ref removed, value2, eventHandler2);
            }
            while ((Object)eventHandler != eventHandler2);
        }
    }

    protected ExpressionBuilder(IExpression expression, ExpressionContainerViewControllerContext context)
    {
        this.expression = expression as IBinaryExpression;
        Context = context;
    }

    public abstract void Build(Action callback);

    public void ChangeLeftOperand(IExpressionOperand operand)
    {
        // Stores the result of Clone() rather than the given instance; the as-cast yields null if
        // Clone returns a type that is not an IExpressionOperand.
        expression.LeftOperand = operand.Clone() as IExpressionOperand;
        // Conditions are filtered by the new left data type. If the current condition is not among
        // them it falls back to the first allowed one, and First() throws when none are allowed.
        List<ExpressionOperandCondition> conditions = Context.Factory.GetAvailableConditions(expression.LeftOperand.DataType).ToList();
        if (!conditions.Contains(Expression.Condition))
        {
            Expression.Condition = conditions.First();
        }
        // Candidates must match both the left operand's data type and its operand type, and must
        // not be restricted to the left side.
        List<IExpressionOperand> rightOperands = Context.AvailableOperands.Where((IExpressionOperand x) => x.IsSuitableForRightSide(expression.LeftOperand.DataType, expression.LeftOperand.OperandType)).ToList();
        if (rightOperands.Any())
        {
            // A Unary left operand drops an existing right operand. Otherwise a new right operand
            // is chosen only when none is set or its data type differs; for example, a Double
            // right operand survives a switch to another Double left operand but is replaced after
            // a switch to a String one. A Unary left with no right operand falls into the else
            // branch and gets one from the Unary candidates. With no candidates, the right operand
            // is left as it is.
            if (Expression.RightOperand != null && expression.LeftOperand.OperandType == ExpressionOperandType.Unary)
            {
                Expression.RightOperand = null;
            }
            else if (Expression.RightOperand == null || expression.LeftOperand.DataType != Expression.RightOperand.DataType)
            {
                Expression.RightOperand = SelectRightOperand(rightOperands).Clone() as IExpressionOperand;
            }
        }
        OnNeedRepopulate();
    }

    /// <summary>
    /// The default pick is the first candidate; ChangeLeftOperand only calls this with a non-empty
    /// list.
    /// </summary>
    protected virtual IExpressionOperand SelectRightOperand(List<IExpressionOperand> operands)
    {
        return operands.First();
    }

    /// <summary>
    /// Stores a clone of the chosen operand and asks views to repopulate; no check is made against
    /// the left side's data type.
    /// </summary>
    protected void ChangeRightOperand(IExpressionOperand operand)
    {
        Expression.RightOperand = operand.Clone() as IExpressionOperand;
        OnNeedRepopulate();
    }

    /// <summary>
    /// Raises NeedRepopulate only if some changed setting shares a name with one of the sender's
    /// main settings from the factory. For example, a change list holding Period and Color, with
    /// Period a main setting, repopulates, while Color alone does not.
    /// </summary>
    protected void OperandSettingChangeHandler(IExpressionOperand sender, IList<SettingItem> settingItem)
    {
        IList<SettingItem> mainSettings = Context.Factory.GetMainSettings(sender);
        Boolean found = false;
        foreach (SettingItem mainSetting in mainSettings)
        {
            if (settingItem.Any((SettingItem x) => x.Name.Equals(mainSetting.Name)))
            {
                found = true;
            }
            if (found)
            {
                break;
            }
        }
        if (found)
        {
            OnNeedRepopulate();
        }
    }

    protected void OnNeedRepopulate()
    {
        // The null-conditional invoke makes raising with no subscribers a no-op.
        needRepopulate?.Invoke(this, EventArgs.Empty);
    }

    protected void OnRemoved()
    {
        removed?.Invoke(this, EventArgs.Empty);
    }
}
