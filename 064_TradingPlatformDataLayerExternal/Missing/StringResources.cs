namespace Resources;

/// <summary>
/// The texts of this assembly (log lines, setting names, the history vendor's name and key). Their table is not in the
/// repository: each accessor returns a marker made from its own name.
/// </summary>
internal static class StringResources
{
    internal static string Count() => "{Count}";
    internal static string ExternalVendorKey() => "{ExternalVendorKey}";
    internal static string ExternalVendorMetadataTitle() => "{ExternalVendorMetadataTitle}";
    internal static string ExternalVendorNativeSymbolId() => "{ExternalVendorNativeSymbolId}";
    internal static string For() => "{For}";
    internal static string From() => "{From}";
    internal static string GetConnectionCancelled() => "{GetConnectionCancelled}";
    internal static string InvalidDataProvideType() => "{InvalidDataProvideType}";
    internal static string InvalidVendorKey() => "{InvalidVendorKey}";
    internal static string LoadHistory() => "{LoadHistory}";
    internal static string LoadHistoryFinished() => "{LoadHistoryFinished}";
    internal static string LogPrefix() => "{LogPrefix}";
    internal static string LogSeparator() => "{LogSeparator}";
    internal static string RequestEnd() => "{RequestEnd}";
    internal static string SettingsCategoryGeneral() => "{SettingsCategoryGeneral}";
    internal static string SettingsLabelDataProvidedType() => "{SettingsLabelDataProvidedType}";
    internal static string SettingsLabelVendorKey() => "{SettingsLabelVendorKey}";
    internal static string TimeSpent() => "{TimeSpent}";
    internal static string To() => "{To}";
    internal static string Try() => "{Try}";
    internal static string TrySubscribeToUnavailableSymbol() => "{TrySubscribeToUnavailableSymbol}";
    internal static string TryToLoadVolumeAnalysisInfoForUnavailableSymbol() => "{TryToLoadVolumeAnalysisInfoForUnavailableSymbol}";
    internal static string UnConnectionIsCompletedUnsuccessfully() => "{UnConnectionIsCompletedUnsuccessfully}";
    internal static string UnableToFindVendor() => "{UnableToFindVendor}";
    internal static string VendorMetadataToString() => "{VendorMetadataToString}";
    internal static string ms() => "{ms}";
}
