/*
 * Base for alert monitors whose target entity and comparison settings are read back from the
 * inherited expression container through an adapter.
 */
namespace TradingPlatform.PresentationLayer.ExpressionAlert.Monitor
{
    using BusinessLayer;
    using PresentationLayer.Plugins.Abstractions.Expressions;
    using PresentationLayer.Plugins.CustomActions.Expressions.Adapters;

    internal abstract class AdditionalInfoEntity_AlertMonitor<T> : AlertMonitorBase where T : class, IAdditionalInfoEntity
    {
        /// <summary>
        /// Each getter builds a new adapter over the current ExpressionContainer on every read, so
        /// values follow the container and are never cached here.
        /// </summary>
        protected T Entity
        {
            get => new AdditionalInfoEntityAlertMonitorAdapter<T>(this.ExpressionContainer).Entity;
        }

        public string Parameter
        {
            get => new AdditionalInfoEntityAlertMonitorAdapter<T>(this.ExpressionContainer).Parameter;
        }

        public ExpressionOperandCondition Condition
        {
            get => new AdditionalInfoEntityAlertMonitorAdapter<T>(this.ExpressionContainer).Condition;
        }

        public object Value
        {
            get => new AdditionalInfoEntityAlertMonitorAdapter<T>(this.ExpressionContainer).Value;
        }

        protected AdditionalInfoEntity_AlertMonitor()
        {
        }
    }
}
