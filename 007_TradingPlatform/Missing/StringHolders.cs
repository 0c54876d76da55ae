// Stand-ins for string holder classes the code reads and the repository lacks (their texts are absent): each
// member returns a marker made from its own name; no text is guessed.
namespace TradingPlatform.PresentationLayer.Plugins
{
    internal static class FormattedValueVeql
    {
        public const string DisplayFormatString01 = "{DisplayFormatString01}";
        public const string DisplayFormatString02 = "{DisplayFormatString02}";
        public const string DisplayFormatString03 = "{DisplayFormatString03}";
        public const string DisplayFormatString04 = "{DisplayFormatString04}";
        public const string DisplayFormatString05 = "{DisplayFormatString05}";
        public const string DisplayFormatString06 = "{DisplayFormatString06}";
        public const string DisplayFormatString07 = "{DisplayFormatString07}";
        public const string DisplayFormatString08 = "{DisplayFormatString08}";
        public const string DisplayFormatString09 = "{DisplayFormatString09}";
        public const string DisplayFormatString10 = "{DisplayFormatString10}";
        public const string DisplayFormatString11 = "{DisplayFormatString11}";
        public const string DisplayFormatString12 = "{DisplayFormatString12}";
        public const string DisplayFormatString13 = "{DisplayFormatString13}";
        public const string DisplayFormatString14 = "{DisplayFormatString14}";
        public const string DisplayFormatString15 = "{DisplayFormatString15}";
        public const string Empty = "{Empty}";
        public const string FormatModeSelected = "{FormatModeSelected}";
        public const string FormatModeText = "{FormatModeText}";
        public const string IncludeTrailingZerosText = "{IncludeTrailingZerosText}";
        public const string MinValueForAbbreviateText = "{MinValueForAbbreviateText}";
        public const string PrecisionText = "{PrecisionText}";
        public const string Settings = "{Settings}";
    }

    internal static class GroupedProgressData
    {
        public const string Comma = "{Comma}";
        public const string DateFormat = "{DateFormat}";
        public const string LoadData = "{LoadData}";
        public const string Separator = "{Separator}";
    }

    internal static class SymbolInPluginTitleData
    {
        public const string Separator = "{Separator}";
    }
}

namespace TradingPlatform.PresentationLayer.Plugins.properties
{
    internal static class SettingsStringEnum
    {
        public const string AbbreviatePrecision = "{AbbreviatePrecision}";
        public const string FormatMode = "{FormatMode}";
        public const string IncludeTrailingZeros = "{IncludeTrailingZeros}";
        public const string MinValueForAbbreviate = "{MinValueForAbbreviate}";
        public const string RoundPrecision = "{RoundPrecision}";
        public const string SetValueException = "{SetValueException}";
        public const string StringManage = "{StringManage}";
    }
}
