// Stand-ins for the localized-text and key holders the host names (NamesRes, TemplateConstants, LocalizedStrings,
// LoadSaveTemplateRes, HostPluginRegistry, Charts.Constants): their texts are absent from the repository, so each member
// is a marker made from its own name (nothing is decoded).
namespace TradingPlatform.PresentationLayer
{
    internal static class NamesRes
    {
        public const string ChildPluginsLocked = "{NamesRes.ChildPluginsLocked}";
        public const string Id = "{NamesRes.Id}";
        public const string IsActive = "{NamesRes.IsActive}";
        public const string Settings = "{NamesRes.Settings}";
        public const string ShortName = "{NamesRes.ShortName}";
    }

    internal static class TemplateConstants
    {
        public const string DefaultMaximizedChildPluginID = "{TemplateConstants.DefaultMaximizedChildPluginID}";
        public const string MainPlugin = "{TemplateConstants.MainPlugin}";
        public const string MaximizedChildPluginID = "{TemplateConstants.MaximizedChildPluginID}";
    }

    internal static class LocalizedStrings
    {
        public const string Schema = "{LocalizedStrings.Schema}";
    }

    internal static class LoadSaveTemplateRes
    {
        public const string FileNameIncludesInvalidChars = "{LoadSaveTemplateRes.FileNameIncludesInvalidChars}";
        public const string NameTemplateCannotBeEmpty = "{LoadSaveTemplateRes.NameTemplateCannotBeEmpty}";
        public const string WorkspaceNameIsAlreadyExists = "{LoadSaveTemplateRes.WorkspaceNameIsAlreadyExists}";
    }

    internal static class HostPluginRegistry
    {
        internal static class BrandingInformationCategories
        {
            public const string PlatformLanguages = "{HostPluginRegistry.BrandingInformationCategories.PlatformLanguages}";
        }
    }

    internal static class Charts
    {
        internal static class Constants
        {
            public const string WorkspaceFileName = "{Charts.Constants.WorkspaceFileName}";
        }
    }
}
