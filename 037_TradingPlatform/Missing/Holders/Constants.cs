// Stand-in for the hidden string table Constants: its texts are absent from the repository, so each member returns a marker
// made from its own name (nothing is decoded).
namespace TradingPlatform.PresentationLayer
{
    internal static class Constants
    {
        public const string AccountsManagerPanelName = "{Constants.AccountsManagerPanelName}";
        public const string AlertMonitor = "{Constants.AlertMonitor}";
        public const string AlertsLogPanelName = "{Constants.AlertsLogPanelName}";
        public const string Backup = "{Constants.Backup}";
        public const string BreadCrumbsPluginParametersSource = "{Constants.BreadCrumbsPluginParametersSource}";
        public const string BreadCrumbsPlugins = "{Constants.BreadCrumbsPlugins}";
        public const string BreadCrumbsPluginsAurora = "{Constants.BreadCrumbsPluginsAurora}";
        public const string BreadCrumbsPluginsBounds_SJ = "{Constants.BreadCrumbsPluginsBounds_SJ}";
        public const string BreadCrumbsPlugins_SJ = "{Constants.BreadCrumbsPlugins_SJ}";
        public const string BrowserUrlKey = "{Constants.BrowserUrlKey}";
        public const string CancelAll = "{Constants.CancelAll}";
        public const string ChartPanelName = "{Constants.ChartPanelName}";
        public const string CheckUpdatePopupName = "{Constants.CheckUpdatePopupName}";
        public const string ClosePositions = "{Constants.ClosePositions}";
        public const string ConfigExtension = "{Constants.ConfigExtension}";
        public const string ConfirmOtpPluginName = "{Constants.ConfirmOtpPluginName}";
        public const string ConfirmTradingHotkeysSetting = "{Constants.ConfirmTradingHotkeysSetting}";
        public const string ConfirmTradingOnRealConnectionWithRunningSimulatorSetting = "{Constants.ConfirmTradingOnRealConnectionWithRunningSimulatorSetting}";
        public const string ConnectionsGroup = "{Constants.ConnectionsGroup}";
        public const string ConnectionsGroupSubConnectionsPostfix = "{Constants.ConnectionsGroupSubConnectionsPostfix}";
        public const string ControlCenter = "{Constants.ControlCenter}";
        public const string CustomAccountNameProviderSaveError = "{Constants.CustomAccountNameProviderSaveError}";
        public const string Default = "{Constants.Default}";
        public const string DefaultRtdCustomFormula = "{Constants.DefaultRtdCustomFormula}";
        public const string DefaultRtdCustomSeparator = "{Constants.DefaultRtdCustomSeparator}";
        public const string DefaultSettings = "{Constants.DefaultSettings}";
        public const string EmptySymbolListSettings = "{Constants.EmptySymbolListSettings}";
        public const string EnableUseTelegramAlerts = "{Constants.EnableUseTelegramAlerts}";
        public const string EndLoadSettings = "{Constants.EndLoadSettings}";
        public const string EndSymbolLoadLog = "{Constants.EndSymbolLoadLog}";
        public const string EndSynthetic = "{Constants.EndSynthetic}";
        public const string EndSyntheticSettingsLoad = "{Constants.EndSyntheticSettingsLoad}";
        public const string ErrorWhileSavingCollapsedFilterGroups = "{Constants.ErrorWhileSavingCollapsedFilterGroups}";
        public const string FailureOccurredSettings = "{Constants.FailureOccurredSettings}";
        public const string FileMask = "{Constants.FileMask}";
        public const string Flatten = "{Constants.Flatten}";
        public const string FullStop = "{Constants.FullStop}";
        public const string HeatmapCombinePanelName = "{Constants.HeatmapCombinePanelName}";
        public const string HelloPanelName = "{Constants.HelloPanelName}";
        public const string HistoryLookupPanelName = "{Constants.HistoryLookupPanelName}";
        public const string IncomeDataDirectory = "{Constants.IncomeDataDirectory}";
        public const string InitialSymbolParamName = "{Constants.InitialSymbolParamName}";
        public const string LicenceManagerSettingsInitialize = "{Constants.LicenceManagerSettingsInitialize}";
        public const string LicencePluginName = "{Constants.LicencePluginName}";
        public const string LoadCustomSessionSettingsLog = "{Constants.LoadCustomSessionSettingsLog}";
        public const string LoadRiskManagerHistory = "{Constants.LoadRiskManagerHistory}";
        public const string LoadSynthethicSettings = "{Constants.LoadSynthethicSettings}";
        public const string LoadingSymbolListSettingsLog = "{Constants.LoadingSymbolListSettingsLog}";
        public const string LogPanelName = "{Constants.LogPanelName}";
        public const string Manager = "{Constants.Manager}";
        public const string MapSymbolSettingsLoading = "{Constants.MapSymbolSettingsLoading}";
        public const string MessageBoxLocalizationGroup = "{Constants.MessageBoxLocalizationGroup}";
        public const string NetVisorDepthOfMarketPluginName = "{Constants.NetVisorDepthOfMarketPluginName}";
        public const string NotificationPanelName = "{Constants.NotificationPanelName}";
        public const string NumberOfSettingGroupsLoaded = "{{Constants.NumberOfSettingGroupsLoaded}}"; // a format string: the braces escaped
        public const string OneClickToolsPluginName = "{Constants.OneClickToolsPluginName}";
        public const string OptionsTablePluginName = "{Constants.OptionsTablePluginName}";
        public const string OptionsTradingPluginName = "{Constants.OptionsTradingPluginName}";
        public const string OrdersPanelName = "{Constants.OrdersPanelName}";
        public const string OtpSettingsPluginName = "{Constants.OtpSettingsPluginName}";
        public const string OwnerPlugin = "{Constants.OwnerPlugin}";
        public const string PositionsPanelName = "{Constants.PositionsPanelName}";
        public const string PrivacyPoliciesDialogPluginName = "{Constants.PrivacyPoliciesDialogPluginName}";
        public const string RecordingTipPluginName = "{Constants.RecordingTipPluginName}";
        public const string ReopenAlwaysProperty = "{Constants.ReopenAlwaysProperty}";
        public const string RestoringSettingFileFaileLog = "{Constants.RestoringSettingFileFaileLog}";
        public const string SafeConnectionSettingsToLocalFile = "{Constants.SafeConnectionSettingsToLocalFile}";
        public const string SafeExtensionsSettingsToLocalFile = "{Constants.SafeExtensionsSettingsToLocalFile}";
        public const string SafeGeneralSettingsToLocalFile = "{Constants.SafeGeneralSettingsToLocalFile}";
        public const string SafeLicenseToLocalFile = "{Constants.SafeLicenseToLocalFile}";
        public const string SafeMonitoringToLocalFile = "{Constants.SafeMonitoringToLocalFile}";
        public const string SafeRiskManagerSettings = "{Constants.SafeRiskManagerSettings}";
        public const string SafeSesionSettingsError = "{Constants.SafeSesionSettingsError}";
        public const string SafeSessionSettingLoadError = "{Constants.SafeSessionSettingLoadError}";
        public const string SafeSyncGroupToLocalFile = "{Constants.SafeSyncGroupToLocalFile}";
        public const string SafeTemplatesToLocalFile = "{Constants.SafeTemplatesToLocalFile}";
        public const string SaveSettings = "{Constants.SaveSettings}";
        public const string SaveWorkspacesLog = "{Constants.SaveWorkspacesLog}";
        public const string SavedSettingOnDiskLog = "{{Constants.SavedSettingOnDiskLog}}"; // a format string: the braces escaped
        public const string SavingGeneralSettingsLog = "{Constants.SavingGeneralSettingsLog}";
        public const string ScreenCheckIgnoredPlugin = "{Constants.ScreenCheckIgnoredPlugin}";
        public const string SessionPanelName = "{Constants.SessionPanelName}";
        public const string SessionsFileName = "{Constants.SessionsFileName}";
        public const string SettingsFileIsCurrupt = "{Constants.SettingsFileIsCurrupt}";
        public const string SettingsFileLoadFail = "{Constants.SettingsFileLoadFail}";
        public const string SettingsWizardPluginName = "{Constants.SettingsWizardPluginName}";
        public const string StartLoadSettings = "{Constants.StartLoadSettings}";
        public const string StartSymbolLoadLog = "{Constants.StartSymbolLoadLog}";
        public const string StartSynthetic = "{Constants.StartSynthetic}";
        public const string StartSyntheticSettingLoad = "{Constants.StartSyntheticSettingLoad}";
        public const string Symbol = "{Constants.Symbol}";
        public const string SymbolCardPanelName = "{Constants.SymbolCardPanelName}";
        public const string SymbolsLookupPanelName = "{Constants.SymbolsLookupPanelName}";
        public const string TestingStrategyDesktopPluginName = "{Constants.TestingStrategyDesktopPluginName}";
        public const string TradingPanelName = "{Constants.TradingPanelName}";
        public const string TradingStationTitle = "{Constants.TradingStationTitle}";
        public const string TransactionPanelName = "{Constants.TransactionPanelName}";
        public const string UploadSettingsFileFailed = "{Constants.UploadSettingsFileFailed}";
        public const string UseTelegramAlerts = "{Constants.UseTelegramAlerts}";
        public const string WebBrowsePluginName = "{Constants.WebBrowsePluginName}";
        public const string WebBrowser = "{Constants.WebBrowser}";
        internal static class WindowDefaultSizeType
        {
            public const string SizePropertyName = "{Constants.WindowDefaultSizeType.SizePropertyName}";
        }
        public const string WorkspaceDisplayAskInCenter = "{Constants.WorkspaceDisplayAskInCenter}";
        public const string WorkspaceDisplayBidInCenter = "{Constants.WorkspaceDisplayBidInCenter}";
        public const string WorkspaceDisplayPLInTicks = "{Constants.WorkspaceDisplayPLInTicks}";
        public const string WorkspaceDisplayQuantityInLots = "{Constants.WorkspaceDisplayQuantityInLots}";
        public const string WorkspacePluginName = "{Constants.WorkspacePluginName}";
    }
}
