/*
 * Price alert monitor that reads its symbol, condition and price from the expression container
 * through a new adapter on each access. After parameters are applied, it builds its default
 * description from those three values.
 */
namespace TradingPlatform.PresentationLayer.ExpressionAlert.Monitor
{
    using BusinessLayer;
    using BusinessLayer.Utils;
    using PresentationLayer.Plugins.Abstractions.CustomActions;
    using PresentationLayer.Plugins.Abstractions.CustomActions.AlertMonitors;
    using PresentationLayer.Plugins.Abstractions.CustomActions.Models;
    using PresentationLayer.Plugins.Abstractions.Expressions;
    using PresentationLayer.Plugins.CustomActions.Expressions.Adapters;
    internal class PriceAlertMonitor_Simple : AlertMonitorBase, IPriceAlertMonitor, ICustomActionContext, ICurrentSymbol
    {
        public override AlertMonitorType Type => AlertMonitorType.PRICE;

        public Symbol CurrentSymbol
        {
            get => new PriceAlertMonitorAdapter(this.ExpressionContainer).Symbol;
            // The setter is empty, so assigning a symbol through ICurrentSymbol has no effect and
            // the getter keeps reading from the container.
            set { }
        }

        public ExpressionOperandCondition Condition => new PriceAlertMonitorAdapter(this.ExpressionContainer).Condition;
        public double Price => new PriceAlertMonitorAdapter(this.ExpressionContainer).Price;

        internal override void ApplyParameters(AlertMonitorParameters parameters, EntityLifecycle lifecycle)
        {
            base.ApplyParameters(parameters, lifecycle);
            // A custom description is kept as it is, and only the generated one is rebuilt.
            if (UseCustomDescription)
                return;
            // If the symbol is null, the symbol and price parts become empty, because FormatPrice
            // is reached only through the null-conditional call.
            Description = $"{CurrentSymbol}{Strings.Separator()}{Condition.GetDescription()}{Strings.Separator()}{CurrentSymbol?.FormatPrice(Price)}";
        }

        /// <summary>
        /// The context name puts the symbol before the monitor name, joined by the separator.
        /// </summary>
        string ICustomActionContext.Name => $"{CurrentSymbol}{Strings.Separator()}{Name}";
    }
}
