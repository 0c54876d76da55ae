/*
 * Exposes an operand's settings as an ICustomizable and reports each write. The setter stores the
 * new list on the operand, then calls the handler with the operand and that list, and skips the
 * call when no handler was given.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.Expressions;

namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers.ExpressionControllers.Models;

public class ExpressionOperandSettingWrapper : ICustomizable
{
    private readonly IExpressionOperand operand;
    private readonly ExpressionOperandSettingChangeHandler handler;

    public ExpressionOperandSettingWrapper(IExpressionOperand operand, ExpressionOperandSettingChangeHandler handler)
    {
        this.operand = operand;
        this.handler = handler;
    }

    public IList<SettingItem> Settings
    {
        get
        {
            return operand.Settings;
        }
        set
        {
            operand.Settings = value;
            handler?.Invoke(operand, value);
        }
    }
}
