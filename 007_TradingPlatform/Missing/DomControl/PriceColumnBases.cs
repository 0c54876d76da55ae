// DOM columns (cols20, issue 20): the absent bases of Plugins/Scalper's PnlColumn (the DOM's P/L column), written from
// it: ScalperPriceColumn, a DOM column keyed by the rows' prices, on ScalperColumnBase (the base PnlColumn casts to for a
// row's text brush), both on src/_'s DOM column base 냤냒 under the names PnlColumn uses; its string table LocalStrings
// (markers made from each name); its cell style CellStyle/CellStyleType = src/_'s 너낽/너냵 (aliases in Aliases.cs).
using System.Drawing;
using TradingPlatform.PresentationLayer.Renderers.LadderView.Model;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Model;

namespace TradingPlatform.PresentationLayer.Plugins.Scalper
{
    /// <summary>A DOM column under the names of the Plugins/Scalper columns.</summary>
    internal abstract class ScalperColumnBase : 냤.냤냒
    {
        protected ScalperColumnBase(ScalperGeneralSettings settings, Level2ModelBase model, IModifierKeys modifierKeys) : base(settings, model, modifierKeys)
        {
        }

        /// <summary>The general settings (fonts).</summary>
        protected ScalperGeneralSettings fonts => 낒넑낤;

        /// <summary>The ladder model (rows, row height, symbol).</summary>
        protected Level2ModelBase model => 낒날넎;

        /// <summary>The ladder model's prices and tick size (current bid/ask, custom tick size).</summary>
        protected Level2ModelBase settings => 낒날넎;

        /// <summary>The text format of the column's alignment.</summary>
        protected StringFormat stringFormat => 낒낻냷;

        /// <summary>The text brush of the row at the index.</summary>
        public Brush GetFontBrush(int index) => 넌(index);

        /// <summary>The row's highlight, or none.</summary>
        protected CellStyle GetCellStyle(TradingPlatform.PresentationLayer.Renderers.Scalper.Model.ScalperDataItemBase item) => 낒(item);

        protected void DrawBracket(Graphics gr, Rectangle cell, Pen pen) => 낿(gr, cell, pen);
    }

    /// <summary>A DOM column of values at the rows' prices.</summary>
    internal abstract class ScalperPriceColumn : ScalperColumnBase
    {
        protected ScalperPriceColumn(ScalperGeneralSettings settings, Level2ModelBase model, IModifierKeys modifierKeys) : base(settings, model, modifierKeys)
        {
        }
    }

    /// <summary>The P/L column's texts and setting keys (a hidden table: markers made from each name).</summary>
    internal static class LocalStrings
    {
        public static string PnlColumnId() => "{LocalStrings.PnlColumnId}";
        public static string LocalizationGroup() => "{LocalStrings.LocalizationGroup}";
        public static string HeaderText() => "{LocalStrings.HeaderText}";
        public static string TicksModeText() => "{LocalStrings.TicksModeText}";
        public static string PercentModeText() => "{LocalStrings.PercentModeText}";
        public static string AmountModeText() => "{LocalStrings.AmountModeText}";
        public static string AmountPerLotModeText() => "{LocalStrings.AmountPerLotModeText}";
        public static string DisplayModeSetting() => "{LocalStrings.DisplayModeSetting}";
        public static string DisplayModeText() => "{LocalStrings.DisplayModeText}";
        public static string ShowUnitsSetting() => "{LocalStrings.ShowUnitsSetting}";
        public static string ShowUnitsText() => "{LocalStrings.ShowUnitsText}";
        public static string InProfitSetting() => "{LocalStrings.InProfitSetting}";
        public static string InProfitText() => "{LocalStrings.InProfitText}";
        public static string OutProfitSetting() => "{LocalStrings.OutProfitSetting}";
        public static string OutProfitText() => "{LocalStrings.OutProfitText}";
        public static string InLossSetting() => "{LocalStrings.InLossSetting}";
        public static string InLossText() => "{LocalStrings.InLossText}";
        public static string OutLossSetting() => "{LocalStrings.OutLossSetting}";
        public static string OutLossText() => "{LocalStrings.OutLossText}";
        public static string FontColorText() => "{LocalStrings.FontColorText}";
        public static string BackColorText() => "{LocalStrings.BackColorText}";
        public static string UnitSeparator() => "{LocalStrings.UnitSeparator}";
        public static string TicksSuffix() => "{LocalStrings.TicksSuffix}";
        public static string PercentSuffix() => "{LocalStrings.PercentSuffix}";
    }
}
