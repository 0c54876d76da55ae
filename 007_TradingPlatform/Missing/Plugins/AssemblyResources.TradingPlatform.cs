namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>Stand-in for the string holder AssemblyResources (its texts are absent): each member is a marker made from its name.</summary>
    internal static class AssemblyResources
    {
        public const string BindablePropertyEnabled = "{AssemblyResources.BindablePropertyEnabled}";
        public const string BindablePropertyVisibility = "{AssemblyResources.BindablePropertyVisibility}";
        public static class LocalizationKeys
        {
            public const string CopyAccountName = "{AssemblyResources.LocalizationKeys.CopyAccountName}";
        }
        public static class PluginParameterConstants
        {
            public const string AccountLookupActionTag = "{AssemblyResources.PluginParameterConstants.AccountLookupActionTag}";
            public const string AccountLookupViewControllerFiltration = "{AssemblyResources.PluginParameterConstants.AccountLookupViewControllerFiltration}";
            public const string CurrentAccountTag = "{AssemblyResources.PluginParameterConstants.CurrentAccountTag}";
            public const string LatestItemPositionTag = "{AssemblyResources.PluginParameterConstants.LatestItemPositionTag}";
            public const string ObjectFilter = "{AssemblyResources.PluginParameterConstants.ObjectFilter}";
        }
        public static class PluginNames
        {
            public const string AccountsList = "{AssemblyResources.PluginNames.AccountsList}";
        }
        public static class IconManager
        {
            public static string Lock(params object[] args) => "{AssemblyResources.IconManager.Lock}";
        }
    }
}
