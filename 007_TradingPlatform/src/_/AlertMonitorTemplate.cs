/*
 * Builds AlertMonitorParameters from per-type presets. A subclass fills the protected fields
 * through five setter overrides, and CreateParameters calls those setters and packs the results
 * into one binary expression inside an AlertMonitorExpressionContainer.
 */
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.CustomActions.Models;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.Expressions;
using TradingPlatform.PresentationLayer.Plugins.CustomActions.Expressions;
namespace 난;

internal abstract class AlertMonitorTemplate(object order)
{
    readonly protected object order = order;
    protected AlertMonitorType nat;
    protected IExpressionOperand _leftOperand;
    protected ExpressionOperandCondition _condition;
    protected IExpressionOperand _rightOperand;
    protected ActionWrapper[] actionWrappers;

    protected abstract void SetAlertMonitorType();
    protected abstract void SetLeftOperand();
    protected abstract void SetCondition();
    protected abstract void SetRightOperand();
    protected abstract void SetActions();

    /// <summary>
    /// The setters run in a fixed order before the object is built, so an override may read fields
    /// set by an earlier step. The shown overrides reassign their field on every call, so repeated
    /// calls rebuild everything from scratch.
    /// </summary>
    public AlertMonitorParameters CreateParameters()
    {
        SetAlertMonitorType();
        SetLeftOperand();
        SetCondition();
        SetRightOperand();
        SetActions();

        // Every result disables the alert after it executes and uses no custom description.
        return new()
        {
            AlertMonitorType = nat,
            ExpressionContainer = new AlertMonitorExpressionContainer(new AlertMonitorBinaryExpression()
            {
                LeftOperand = _leftOperand,
                RightOperand = _rightOperand,
                Condition = _condition,
            }),
            Actions = actionWrappers,
            AfterExecutionAction = AlertMonitorAfterExecutionAction.Disable,
            UseCustomDescription = false,
            CustomDescription = null,
        };
    }

}
