/*
 * Maps an alert monitor type to the objects that serve it. One is a settings converter that turns
 * an expression container into editable setting items and back. The other is a set of default
 * parameters, built by a template chosen for that type. Callers reach both through one shared
 * instance.
 */
namespace TradingPlatform.PresentationLayer.Plugins.CustomActions.Expressions.Misc
{
    using TradingPlatform.PresentationLayer.Plugins.Abstractions.CustomActions.Models;
    using TradingPlatform.PresentationLayer.Plugins.CustomActions.Expressions.Misc.AlertMonitorSettingsConverters;
    using TradingPlatform.PresentationLayer.Plugins.CustomActions.Expressions.Misc.AlertMonitorSettingsConverters.Vanilla;


    public class AlertMonitorFactory
    {
        private static AlertMonitorFactory instance;

        /// <summary>
        /// Created on first read and reused after that.
        /// </summary>
        public static AlertMonitorFactory Instance => AlertMonitorFactory.instance ??= new AlertMonitorFactory();

        /// <summary>
        /// Returns a new converter on each call. Any type other than Price, Symbol or Account
        /// yields null, so callers must check the result before using it.
        /// </summary>
        public IAlertMonitorSettingsConverter CreateConverter(AlertMonitorType alertMonitorType)
        {
            return alertMonitorType switch
            {
                AlertMonitorType.Price => new PriceAlertMonitorSettingsConverter(),
                AlertMonitorType.Symbol => new SymbolAlertMonitorSettingsConverter(),
                AlertMonitorType.Account => new AccountAlertMonitorSettingsConverter(),
                _ => null,
            };
        }

        /// <summary>
        /// Unlike CreateConverter, an unlisted type never yields null here: it falls to the
        /// advanced template. args is handed unchanged to whichever template is built, and the
        /// result is whatever that template's CreateParameters returns.
        /// </summary>
        public AlertMonitorParameters CreateDefaultAlertMonitorParameters(AlertMonitorType alertMonitorType, object args = null)
        {
            난.AlertMonitorTemplate alertMonitorParametersFactory = alertMonitorType switch
            {
                AlertMonitorType.Price => new 냣.PriceAlertTemplate(args),
                AlertMonitorType.Symbol => new 냣.SymbolAlertTemplate(args),
                AlertMonitorType.Account => new 냣.AccountAlertTemplate(args),
                _ => new 냣.AdvancedAlertTemplate(args),
            };

            return alertMonitorParametersFactory.CreateParameters();
        }
    }
}
