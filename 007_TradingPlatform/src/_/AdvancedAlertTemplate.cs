/*
 * Supplies the preset for a new Advanced alert: a SymbolOperand on the order with the field from
 * g.qf.냐(), condition Cross, constant 0.0 and a single message action. These are stored by the
 * setters that CreateParameters calls in turn.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.CustomActions.Models;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.Expressions;
using TradingPlatform.PresentationLayer.Plugins.CustomActions;
using TradingPlatform.PresentationLayer.Plugins.CustomActions.Expressions.Operands;

namespace 냣;

internal class AdvancedAlertTemplate : 난.AlertMonitorTemplate
{
    public AdvancedAlertTemplate(object order) : base(order)
    {
    }

    protected override void SetAlertMonitorType()
    {
        nat = AlertMonitorType.Advanced;
    }

    protected override void SetLeftOperand()
    {
        _leftOperand = new SymbolOperand(order as Symbol, global::g.qf.냐());
    }

    protected override void SetCondition()
    {
        _condition = ExpressionOperandCondition.Cross;
    }

    protected override void SetRightOperand()
    {
        _rightOperand = new CustomDoubleOperand(0.0);
    }

    protected override void SetActions()
    {
        // Unlike the account, price and symbol presets, this one adds no sound action.
        actionWrappers = [new ActionWrapper(MessageCustomAction.DefaultSettings)];
    }
}
