using System.Globalization;

// Hidden string holders and small types the table area uses and nothing defines. The holders' texts are
// absent: each member is a marker made from its own name (setting keys stay consistent between the
// writer and the reader, labels show the marker).
namespace TradingPlatform.PresentationLayer.Renderers.Table
{
    /// <summary>Stand-in for the table's settings-name holder: markers.</summary>
    internal static class GroupsSetting
    {
        public const string All = "{GroupsSetting.All}";
        public const string Ask = "{GroupsSetting.Ask}";
        public const string AskSize = "{GroupsSetting.AskSize}";
        public const string AskSize_Alert = "{GroupsSetting.AskSize_Alert}";
        public const string Ask_Alert = "{GroupsSetting.Ask_Alert}";
        public const string AutoSizeColumns = "{GroupsSetting.AutoSizeColumns}";
        public const string AutoSizeColumnsText = "{GroupsSetting.AutoSizeColumnsText}";
        public const string AutoSort = "{GroupsSetting.AutoSort}";
        public const string AutoSortText = "{GroupsSetting.AutoSortText}";
        public const string Bid = "{GroupsSetting.Bid}";
        public const string BidSize_Alert = "{GroupsSetting.BidSize_Alert}";
        public const string Bid_Alert = "{GroupsSetting.Bid_Alert}";
        public const string Both = "{GroupsSetting.Both}";
        public const string Change = "{GroupsSetting.Change}";
        public const string ChangeP = "{GroupsSetting.ChangeP}";
        public const string ChangeP_Alert = "{GroupsSetting.ChangeP_Alert}";
        public const string Change_Alert = "{GroupsSetting.Change_Alert}";
        public const string CollapseAll = "{GroupsSetting.CollapseAll}";
        public const string Column1Offset = "{GroupsSetting.Column1Offset}";
        public const string Column2Id = "{GroupsSetting.Column2Id}";
        public const string Column2Offset = "{GroupsSetting.Column2Offset}";
        public const string ColumnId = "{GroupsSetting.ColumnId}";
        public const string Columns = "{GroupsSetting.Columns}";
        public const string ColumnsMenu = "{GroupsSetting.ColumnsMenu}";
        public const string Compose = "{GroupsSetting.Compose}";
        public const string ExpandAll = "{GroupsSetting.ExpandAll}";
        public const string FGroupIndex = "{GroupsSetting.FGroupIndex}";
        public const string Font = "{GroupsSetting.Font}";
        public const string GeneralSettings = "{GroupsSetting.GeneralSettings}";
        public const string GridColor = "{GroupsSetting.GridColor}";
        public const string GridColorText = "{GroupsSetting.GridColorText}";
        public const string GroupingBy = "{GroupsSetting.GroupingBy}";
        public const string HeaderDefault = "{GroupsSetting.HeaderDefault}";
        public const string HeaderPrefix = "{GroupsSetting.HeaderPrefix}";
        public const string HeaderSeparator = "{GroupsSetting.HeaderSeparator}";
        public const string HeaderSuffix = "{GroupsSetting.HeaderSuffix}";
        public const string HederUnderlying = "{GroupsSetting.HederUnderlying}";
        public const string HederUnderlyingText = "{GroupsSetting.HederUnderlyingText}";
        public const string Horizontal = "{GroupsSetting.Horizontal}";
        public const string Last = "{GroupsSetting.Last}";
        public const string LastGroupState = "{GroupsSetting.LastGroupState}";
        public const string Last_Alert = "{GroupsSetting.Last_Alert}";
        public const string LineSpacing = "{GroupsSetting.LineSpacing}";
        public const string LineSpacingText = "{GroupsSetting.LineSpacingText}";
        public const string Narrow = "{GroupsSetting.Narrow}";
        public const string Normal = "{GroupsSetting.Normal}";
        public const string SettingName = "{GroupsSetting.SettingName}";
        public const string SettingsMenu = "{GroupsSetting.SettingsMenu}";
        public const string ShowGrid = "{GroupsSetting.ShowGrid}";
        public const string ShowGridText = "{GroupsSetting.ShowGridText}";
        public const string ShowUnit = "{GroupsSetting.ShowUnit}";
        public const string ShowUnitText = "{GroupsSetting.ShowUnitText}";
        public const string SortIndex = "{GroupsSetting.SortIndex}";
        public const string TableConditionId = "{GroupsSetting.TableConditionId}";
        public const string UseSticking = "{GroupsSetting.UseSticking}";
        public const string UseStickingText = "{GroupsSetting.UseStickingText}";
        public const string Value = "{GroupsSetting.Value}";
        public const string Vertical = "{GroupsSetting.Vertical}";
        public const string Volume = "{GroupsSetting.Volume}";
        public const string Volume_Alert = "{GroupsSetting.Volume_Alert}";
        public const string bidSize = "{GroupsSetting.bidSize}";
        public const string extended = "{GroupsSetting.extended}";
    }

    /// <summary>Stand-in for the open-plugin parameter names of the table's editor and alert windows: markers.</summary>
    internal static class QuickTableNativeParams
    {
        public const string ExcelEditorPluginAlias = "{QuickTableNativeParams.ExcelEditorPluginAlias}";
        public const string IgnoreTreeToolbarEditMode = "{QuickTableNativeParams.IgnoreTreeToolbarEditMode}";
        public const string StoredData = "{QuickTableNativeParams.StoredData}";
        public const string WindowLocation = "{QuickTableNativeParams.WindowLocation}";
        public const string WindowOwner = "{QuickTableNativeParams.WindowOwner}";
        public const string WindowSize = "{QuickTableNativeParams.WindowSize}";
        public const string CreateAlertPluginAlias = "{QuickTableNativeParams.CreateAlertPluginAlias}";
        public const string AlertKey = "{QuickTableNativeParams.AlertKey}";
        public const string AlertSymbol = "{QuickTableNativeParams.AlertSymbol}";
    }

    /// <summary>Stand-in for the icon font's glyph holder: markers.</summary>
    internal static class IconFont
    {
        public const string CaretDown = "{IconFont.CaretDown}";
        public const string CaretRight = "{IconFont.CaretRight}";
        public const string CaretUp = "{IconFont.CaretUp}";
        public const string Filter = "{IconFont.Filter}";
    }

    /// <summary>Localization keys of the table (markers).</summary>
    internal enum TableLocalizationKeys
    {
        Undefined
    }

    internal static class TableLocalizationKeysExtensions
    {
        public static string GetLocalizationString(this TableLocalizationKeys key) => TradingPlatform.BusinessLayer.loc._("{TableLocalizationKeys." + key + "}");
    }

    /// <summary>Culture the table formats group keys with.</summary>
    internal static class UiTranslator
    {
        public static readonly CultureInfo InvInfo = CultureInfo.InvariantCulture;
    }

    /// <summary>Stand-in for the hidden accessors of the time column settings: each returns a marker of its name.</summary>
    internal static class customTimeFormatData
    {
        public static string hHg() => "{customTimeFormatData.hHg}";
        public static string nVY() => "{customTimeFormatData.nVY}";
        public static string pHm() => "{customTimeFormatData.pHm}";
        public static string pke() => "{customTimeFormatData.pke}";
        public static string pwM() => "{customTimeFormatData.pwM}";
        public static string rPz() => "{customTimeFormatData.rPz}";
    }

    /// <summary>Stand-in for the table's string holder (texts absent): markers.</summary>
    internal static class Strings
    {
        public const string ActionType = "{Strings.ActionType}";
        public const string All = "{Strings.All}";
        public const string Column = "{Strings.Column}";
        public const string Column2 = "{Strings.Column2}";
        public const string ErrorOccuredWhileProcessing = "{Strings.ErrorOccuredWhileProcessing}";
        public const string ItHasBeenDisabled = "{Strings.ItHasBeenDisabled}";
        public const string Offset = "{Strings.Offset}";
        public const string Offset2 = "{Strings.Offset2}";
        public const string SetAlertsData = "{Strings.SetAlertsData}";
        public const string Type = "{Strings.Type}";
        public const string AtomicName = "{Strings.AtomicName}";
        public const string Color = "{Strings.Color}";
        public const string Color_row = "{Strings.Color_row}";
        public const string Text_color = "{Strings.Text_color}";
        public const string column_list = "{Strings.column_list}";
        public const string Value = "{Strings.Value}";
    }
}

namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>The HTML template names of the table view-controllers (the templates are absent): markers.</summary>
    internal static class HtmlRenderer
    {
        internal static class Html
        {
            internal static class TemplateType
            {
                public const string TableRow = "{Template.TableRow}";
                public const string TableHeader = "{Template.TableHeader}";
                public const string TableHeaderCell = "{Template.TableHeaderCell}";
                public const string TableCell = "{Template.TableCell}";
            }
        }
    }
}
