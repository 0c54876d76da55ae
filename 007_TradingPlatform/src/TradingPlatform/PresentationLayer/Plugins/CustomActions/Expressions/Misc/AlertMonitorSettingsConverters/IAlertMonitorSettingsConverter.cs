/*
 * Contract for converting between an alert's expression container and the setting items a user
 * edits, plus a check on which edited item requires the settings to be rebuilt.
 */
namespace TradingPlatform.PresentationLayer.Plugins.CustomActions.Expressions.Misc.AlertMonitorSettingsConverters
{
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.PresentationLayer.Plugins.Abstractions.Expressions;


    public interface IAlertMonitorSettingsConverter 
    {
        IList<SettingItem> GetSettings(IExpressionContainer expressionContainer);

        IExpressionContainer GetExpressionContainer(IList<SettingItem> settings);

        bool IsRepopulateRequired(SettingItem item);
    }
}
