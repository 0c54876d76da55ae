/*
 * Supplies the preset for a new Account alert: an AccountOperand on the given order, condition
 * Greater, constant 0.0, and message plus sound actions. Each value is written into a base field
 * when AlertMonitorTemplate.CreateParameters calls the setters.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.CustomActions.Models;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.Expressions;
using TradingPlatform.PresentationLayer.Plugins.CustomActions;
using TradingPlatform.PresentationLayer.Plugins.CustomActions.Expressions.Operands;

namespace 냣;

internal class AccountAlertTemplate : 난.AlertMonitorTemplate
{
    public AccountAlertTemplate(object order) : base(order)
    {
    }

    protected override void SetAlertMonitorType()
    {
        nat = AlertMonitorType.Account;
    }

    protected override void SetLeftOperand()
    {
        // An order that is not an Account reaches the operand as null through the as cast.
        _leftOperand = new AccountOperand(order as Account, global::g.qf.냣낫());
    }

    protected override void SetCondition()
    {
        _condition = ExpressionOperandCondition.Greater;
    }

    protected override void SetRightOperand()
    {
        _rightOperand = new CustomDoubleOperand(0.0);
    }

    protected override void SetActions()
    {
        actionWrappers = [new ActionWrapper(MessageCustomAction.DefaultSettings), new ActionWrapper(SoundCustomAction.DefaultSettingsForAlert)];
    }
}
