namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>Stand-in for the string holder PluginSettingsPredefinedKeys (its texts are absent): each member is a marker made from its name.</summary>
    public static class PluginSettingsPredefinedKeys
    {
        public const string Account = "{PluginSettingsPredefinedKeys.Account}";
        public const string AccountParameter = "{PluginSettingsPredefinedKeys.AccountParameter}";
        public const string Alert = "{PluginSettingsPredefinedKeys.Alert}";
        public const string Alerts = "{PluginSettingsPredefinedKeys.Alerts}";
        public const string AlertsManagerAlertElement = "{PluginSettingsPredefinedKeys.AlertsManagerAlertElement}";
        public const string AlertsMarkerSuffix = "{PluginSettingsPredefinedKeys.AlertsMarkerSuffix}";
        public const string AlertsSettings = "{PluginSettingsPredefinedKeys.AlertsSettings}";
        public const string AlertsTitleSuffix = "{PluginSettingsPredefinedKeys.AlertsTitleSuffix}";
        public const string ChildMode = "{PluginSettingsPredefinedKeys.ChildMode}";
        public const string ChildModeWithoutParent = "{PluginSettingsPredefinedKeys.ChildModeWithoutParent}";
        public const string ContextMenuPluginName = "{PluginSettingsPredefinedKeys.ContextMenuPluginName}";
        public const string CreatePanelPlugin1 = "{PluginSettingsPredefinedKeys.CreatePanelPlugin1}";
        public const string CreatePanelPlugin2 = "{PluginSettingsPredefinedKeys.CreatePanelPlugin2}";
        public const string CreatePanelPlugin3 = "{PluginSettingsPredefinedKeys.CreatePanelPlugin3}";
        public const string CreatePanelPlugin4 = "{PluginSettingsPredefinedKeys.CreatePanelPlugin4}";
        public const string CreatePanelPlugin5 = "{PluginSettingsPredefinedKeys.CreatePanelPlugin5}";
        public const string CreatePanelPlugin6 = "{PluginSettingsPredefinedKeys.CreatePanelPlugin6}";
        public const string CreatePanelPlugin7 = "{PluginSettingsPredefinedKeys.CreatePanelPlugin7}";
        public const string CreatePanelPlugin8 = "{PluginSettingsPredefinedKeys.CreatePanelPlugin8}";
        public const string CustomTitle = "{PluginSettingsPredefinedKeys.CustomTitle}";
        public const string CustomizableParameter = "{PluginSettingsPredefinedKeys.CustomizableParameter}";
        public const string DefaultSettingsFileName = "{PluginSettingsPredefinedKeys.DefaultSettingsFileName}";
        public const string DragOverErrorInfo = "{PluginSettingsPredefinedKeys.DragOverErrorInfo}";
        public const string DuplicateParameter = "{PluginSettingsPredefinedKeys.DuplicateParameter}";
        public const string DxFeedAlternativeVendorName = "{PluginSettingsPredefinedKeys.DxFeedAlternativeVendorName}";
        public const string DxFeedVendorName = "{PluginSettingsPredefinedKeys.DxFeedVendorName}";
        public const string ExportPluginName = "{PluginSettingsPredefinedKeys.ExportPluginName}";
        public const string FilterMenuPluginName = "{PluginSettingsPredefinedKeys.FilterMenuPluginName}";
        public const string FullScreenTitleSeparator = "{PluginSettingsPredefinedKeys.FullScreenTitleSeparator}";
        public const string HelpUrlPlaceholder = "{PluginSettingsPredefinedKeys.HelpUrlPlaceholder}";
        // A Guid format for plugin ids: its text is absent, so the Guid default form ("D") stands for it (a marker is no format).
        public const string IdFormat = "D";
        public const string ImagesFolder = "{PluginSettingsPredefinedKeys.ImagesFolder}";
        public const string LinkingColor = "{PluginSettingsPredefinedKeys.LinkingColor}";
        public const string LinkingColor1 = "{PluginSettingsPredefinedKeys.LinkingColor1}";
        public const string LinkingColor2 = "{PluginSettingsPredefinedKeys.LinkingColor2}";
        public const string LinkingColor3 = "{PluginSettingsPredefinedKeys.LinkingColor3}";
        public const string LinkingColor4 = "{PluginSettingsPredefinedKeys.LinkingColor4}";
        public const string LinkingColor5 = "{PluginSettingsPredefinedKeys.LinkingColor5}";
        public const string MainWindowBounds = "{PluginSettingsPredefinedKeys.MainWindowBounds}";
        public const string MainWindowHeight = "{PluginSettingsPredefinedKeys.MainWindowHeight}";
        public const string MainWindowWidth = "{PluginSettingsPredefinedKeys.MainWindowWidth}";
        public const string PositionParameter = "{PluginSettingsPredefinedKeys.PositionParameter}";
        public const string ResourceNameSeparator = "{PluginSettingsPredefinedKeys.ResourceNameSeparator}";
        public const string ResourceNamespaceSeparator = "{PluginSettingsPredefinedKeys.ResourceNamespaceSeparator}";
        public const string ResourcesFolder = "{PluginSettingsPredefinedKeys.ResourcesFolder}";
        public const string ResourcesRootPath = "{PluginSettingsPredefinedKeys.ResourcesRootPath}";
        public const string RestoreHeight = "{PluginSettingsPredefinedKeys.RestoreHeight}";
        public const string RestoreWidth = "{PluginSettingsPredefinedKeys.RestoreWidth}";
        public const string SettingsScreenPluginName = "{PluginSettingsPredefinedKeys.SettingsScreenPluginName}";
        public const string SettingsTitleSuffix = "{PluginSettingsPredefinedKeys.SettingsTitleSuffix}";
        public const string ShowToolBar = "{PluginSettingsPredefinedKeys.ShowToolBar}";
        public const string SimulatorVendorName = "{PluginSettingsPredefinedKeys.SimulatorVendorName}";
        public const string SizeGroup = "{PluginSettingsPredefinedKeys.SizeGroup}";
        public const string Symbol = "{PluginSettingsPredefinedKeys.Symbol}";
        public const string SymbolParameter = "{PluginSettingsPredefinedKeys.SymbolParameter}";
        public const string TemplateResourceSeparator = "{PluginSettingsPredefinedKeys.TemplateResourceSeparator}";
        public const string TitleParameter = "{PluginSettingsPredefinedKeys.TitleParameter}";
        public const string TopMost = "{PluginSettingsPredefinedKeys.TopMost}";
        public const string ValueParameter = "{PluginSettingsPredefinedKeys.ValueParameter}";
        public const string WeltenoVendorName = "{PluginSettingsPredefinedKeys.WeltenoVendorName}";
        public const string WindowHeight = "{PluginSettingsPredefinedKeys.WindowHeight}";
        public const string WindowWidth = "{PluginSettingsPredefinedKeys.WindowWidth}";
        public const string DuplicateFormat_ClonePostfix = "{PluginSettingsPredefinedKeys.DuplicateFormat_ClonePostfix}";
    }
}
