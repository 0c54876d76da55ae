// The string tables DOMColumnBase (src/DOMColumns) reads its setting names, menu texts and plugin parameter names from;
// absent from the repository. Hidden strings are not decoded: each entry is a marker made from its own name.
namespace DOMColumns
{
    internal static class Native
    {
        public const string Alignment = "{Alignment}";
        public const string BackColor = "{BackColor}";
        public const string Colors = "{Colors}";
        public const string ColumnInternalOrdering = "{ColumnInternalOrdering}";
        public const string ContentAligment = "{ContentAligment}";
        public const string ContentFont = "{ContentFont}";
        public const string HeaderAligment = "{HeaderAligment}";
        public const string HeaderFont = "{HeaderFont}";
        public const string HeaderText = "{HeaderText}";
        public const string LabelMinimalTicks = "{LabelMinimalTicks}";
        public const string MinListTicks = "{MinListTicks}";
        public const string MinimalColumnWidth = "{MinimalColumnWidth}";
        public const string ShowColumn = "{ShowColumn}";
        public const string UseTotalFilter = "{UseTotalFilter}";
        public const string UseTotalFilterLess = "{UseTotalFilterLess}";
        public const string cscMsg = "{cscMsg}";
        public const string cscMsgC = "{cscMsgC}";
        public const string fntMsg = "{fntMsg}";
        public const string gTotal = "{gTotal}";
        public const string percent = "{percent}";
        public const string selectedHeaderLikeTotal = "{selectedHeaderLikeTotal}";
        public const string totalFilterLessValue = "{totalFilterLessValue}";
        public const string totalFilterValue = "{totalFilterValue}";
    }

    internal static class DOMColumnsSR
    {
        public const string AllColumnsFitWidth = "{AllColumnsFitWidth}";
        public const string BackColor = "{BackColor}";
        public const string ColumnStyle = "{ColumnStyle}";
        public const string ContentFont = "{ContentFont}";
        public const string HeaderFont = "{HeaderFont}";
        public const string ResetColumn = "{ResetColumn}";
        public const string SetTicksHeaderText = "{SetTicksHeaderText}";
        public const string SetTicksTitle = "{SetTicksTitle}";
        public const string SetupHeaderLikeTotalText = "{SetupHeaderLikeTotalText}";
        public const string UseHeaderLikeTotalText = "{UseHeaderLikeTotalText}";

        public static string SetupWidthManually(int ticks) => "{SetupWidthManually}";
    }
}

namespace TradingPlatform.PresentationLayer.Plugins
{
    internal static class PluginInternalParametersSR
    {
        public const string AllowResizeListener = "{AllowResizeListener}";
        public const string InternalBasicControlSpaceEnabled = "{InternalBasicControlSpaceEnabled}";
        public const string InternalSize = "{InternalSize}";
    }
}
