using TradingPlatform.BusinessLayer.Utils;

namespace TradingPlatform.PresentationLayer.Plugins.Abstractions.CustomActions.Models;

/// <summary>The alert monitor enums' texts (their [Description], else their names) for the alerts manager's columns and
/// drop-downs.</summary>
public static class AlertMonitorEnumDescriptions
{
    public static string GetDescription(this AlertMonitorType value) => EnumExtensions.GetDescription(value);

    public static string GetDescription(this AlertMonitorStatus value) => EnumExtensions.GetDescription(value);

    public static string GetDescription(this AlertMonitorAfterExecutionAction value) => EnumExtensions.GetDescription(value);
}
