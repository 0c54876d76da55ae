namespace TradingPlatform.BusinessLayer;

public static partial class loc
{
    /// <summary>Context name of the English texts.</summary>
    public const string en = "en";

    /// <summary>The keys of the program's own texts by name: each key is its own name (no translation tables here).</summary>
    public static LocProvider Provider { get; } = new LocProvider();

    /// <summary>Marks a text as a key to translate later; returns it.</summary>
    public static string key(string key) => key;

    /// <summary>Texts the branding hides (none without branding tables).</summary>
    public static bool IsHidden(string key) => false;

}

/// <summary>The keys of the program's own texts that the parts name; each key is its own name (no translation tables here).</summary>
public sealed class LocProvider
{
    public string PanelSettingsPluginAddAlertTooltip => nameof(PanelSettingsPluginAddAlertTooltip);
    public string PanelSettingsPluginDuplicateAlertConfirmation => nameof(PanelSettingsPluginDuplicateAlertConfirmation);
    public string PanelSettingsPluginDuplicateAlertTooltip => nameof(PanelSettingsPluginDuplicateAlertTooltip);
    public string PanelSettingsPluginRemoveAlertTooltip => nameof(PanelSettingsPluginRemoveAlertTooltip);
    public string PanelSettingsPluginSettingsVisualGroup => nameof(PanelSettingsPluginSettingsVisualGroup);
    public string PluginAlertsMenu => nameof(PluginAlertsMenu);
    public string PluginApplyTemplateMenu => nameof(PluginApplyTemplateMenu);
    public string PluginCloseConfirmationPrefix => nameof(PluginCloseConfirmationPrefix);
    public string PluginCloseConfirmationSuffix => nameof(PluginCloseConfirmationSuffix);
    public string PluginCreateBindMenu => nameof(PluginCreateBindMenu);
    public string PluginCreatePanelItem1 => nameof(PluginCreatePanelItem1);
    public string PluginCreatePanelItem2 => nameof(PluginCreatePanelItem2);
    public string PluginCreatePanelItem3 => nameof(PluginCreatePanelItem3);
    public string PluginCreatePanelItem4 => nameof(PluginCreatePanelItem4);
    public string PluginCreatePanelItem5 => nameof(PluginCreatePanelItem5);
    public string PluginCreatePanelItem6 => nameof(PluginCreatePanelItem6);
    public string PluginCreatePanelItem7 => nameof(PluginCreatePanelItem7);
    public string PluginCreatePanelItem8 => nameof(PluginCreatePanelItem8);
    public string PluginCreatePanelMenu => nameof(PluginCreatePanelMenu);
    public string PluginCustomTitleText => nameof(PluginCustomTitleText);
    public string PluginDemoConnectionLabel => nameof(PluginDemoConnectionLabel);
    public string PluginDuplicatePanelMenu => nameof(PluginDuplicatePanelMenu);
    public string PluginExportDataMenu => nameof(PluginExportDataMenu);
    public string PluginFullScreenTitle => nameof(PluginFullScreenTitle);
    public string PluginHelpMenu => nameof(PluginHelpMenu);
    public string PluginHistoricalDataLabel => nameof(PluginHistoricalDataLabel);
    public string PluginLockedNotificationMessage => nameof(PluginLockedNotificationMessage);
    public string PluginLockedNotificationTitle => nameof(PluginLockedNotificationTitle);
    public string PluginMakeScreenshotMenu => nameof(PluginMakeScreenshotMenu);
    public string PluginMappedSymbolLabel => nameof(PluginMappedSymbolLabel);
    public string PluginMaximizeTooltip => nameof(PluginMaximizeTooltip);
    public string PluginPaperConnectionLabel => nameof(PluginPaperConnectionLabel);
    public string PluginRestoreTooltip => nameof(PluginRestoreTooltip);
    public string PluginSaveAsDefaultMenu => nameof(PluginSaveAsDefaultMenu);
    public string PluginSaveTemplateMenu => nameof(PluginSaveTemplateMenu);
    public string PluginSettingsMenu => nameof(PluginSettingsMenu);
    public string PluginSettingsMergerDefaultHighlightingAlertsVisualGroup => nameof(PluginSettingsMergerDefaultHighlightingAlertsVisualGroup);
    public string PluginShowToolbar => nameof(PluginShowToolbar);
    public string PluginSimulationConnectionLabel => nameof(PluginSimulationConnectionLabel);
    public string PluginSimulatorLabel => nameof(PluginSimulatorLabel);
    public string PluginTopMostMenu => nameof(PluginTopMostMenu);
    public string PluginUnsupportedEventMessage => nameof(PluginUnsupportedEventMessage);
    public string PluginViewMenu => nameof(PluginViewMenu);
}
