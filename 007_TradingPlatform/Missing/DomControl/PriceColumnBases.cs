// DOM columns: the absent bases of Plugins/Scalper's PnlColumn (the DOM's P/L column), written from
// it: ScalperPriceColumn, a DOM column keyed by the rows' prices, on ScalperColumnBase (the base PnlColumn casts to for a
// row's text brush), both on src/_'s DOM column base 냤냒 under the names PnlColumn uses; its string table LocalStrings
// (markers made from each name); its cell style CellStyle/CellStyleType = src/_'s CellStyle/CellStyleType (aliases in Aliases.cs).
// Also the absent base of Plugins/Scalper/Columns' RecentLastTradeSizeColumn (the DOM's recent last-trade size column):
// ScalperLastTradeSizeColumn, a DOM column reading the DOM model's last trade (LastTradeData), and the setting keys and
// texts it names (InternalSettingNames, Constants, Strings: markers).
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

    /// <summary>A DOM column of the last trade: the DOM model's last trade (size, price direction, volumes per price since a
    /// reset) under the names the last-trade columns use.</summary>
    internal abstract class ScalperLastTradeSizeColumn : ScalperColumnBase
    {
        protected ScalperLastTradeSizeColumn(ScalperGeneralSettings settings, Level2ModelBase model, IModifierKeys modifierKeys) : base(settings, model, modifierKeys)
        {
        }

        /// <summary>The general settings (fonts, value formatting).</summary>
        protected ScalperGeneralSettings Skin => 낒넑낤;

        /// <summary>The ladder model (rows, row height, symbol).</summary>
        protected Level2ModelBase ScalperSettings => 낒날넎;

        /// <summary>The DOM model's last trade and the volumes traded per price.</summary>
        protected DOMDataModelBase LastTradeData => 낒날넎 as DOMDataModelBase;

        protected StringFormat ContentStringFormat => 낒낻냷;

        /// <summary>The widest text drawn (with its padding).</summary>
        protected int TotalWidth { get => 낒낻냲; set => 낒낻냲 = value; }

        /// <summary>The text brush of a row.</summary>
        protected virtual Brush Foreground(int side = 0) => 넌(side);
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

    /// <summary>The last-trade columns' setting keys (a hidden table: markers made from each name).</summary>
    internal static class InternalSettingNames
    {
        public const string RecentLastTradeSizeDoNotDraw = "{InternalSettingNames.RecentLastTradeSizeDoNotDraw}";
        public const string RecentLastTradeSizeShowTotal = "{InternalSettingNames.RecentLastTradeSizeShowTotal}";
        public const string ScalperBuyBuy = "{InternalSettingNames.ScalperBuyBuy}";
        public const string ScalperSellSell = "{InternalSettingNames.ScalperSellSell}";
        public const string ScalperNeutralNeutral = "{InternalSettingNames.ScalperNeutralNeutral}";
    }
}

namespace TradingPlatform.PresentationLayer.Plugins
{
    // The last-trade column's names in the hidden holders Constants and Strings (markers made from each name).
    internal static partial class Constants
    {
        public const string ScalperRecentLastTradeSizeColumnId = "{Constants.ScalperRecentLastTradeSizeColumnId}";
    }

    internal static partial class Strings
    {
        public const string LastTrades_MainColumnsLocalization = "{Strings.LastTrades_MainColumnsLocalization}";
        public const string RecentLastTradeSizeMode = "{Strings.RecentLastTradeSizeMode}";
        public const string RecentLastTradeSizeModeAbsolute = "{Strings.RecentLastTradeSizeModeAbsolute}";
        public const string RecentLastTradeSizeModeCumulative = "{Strings.RecentLastTradeSizeModeCumulative}";
        public const string DecreaseColor = "{Strings.DecreaseColor}";
        public const string IncreaseColor = "{Strings.IncreaseColor}";
        public const string ScalperBuy = "{Strings.ScalperBuy}";
        public const string Sell = "{Strings.Sell}";
        public const string ScalperNeutral = "{Strings.ScalperNeutral}";
    }
}
