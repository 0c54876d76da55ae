// DOM columns: the DOM's recent bid and ask trade-size columns are src/ScalperPriceLadder's
// BidCumulativeColumnBase/AskCumulativeColumnBase (each price's volume traded at the bid or ask since a reset, from the DOM
// model's recent cumulative levels RecentCumulativeLevelsCalculator, with the side's total) in place of the written RecentBid/AskTradeSizeRenderer
// (aliases in Aliases.cs). Their absent base ScalperColumnBase is written here on the DOM column base of the Plugins/Scalper
// columns, under the names LevelColumnBase calls: the ladder model (ScalperObject), its recent-levels model
// (EmulatorBasedHelper: the DOM model), the general settings (LayoutManager), the row's configured brushes, a histogram bar
// of a value, the cell alignment and value visualisation; the column's menu offers a reset of its side's levels, handed
// to the control by SubscribeProviderReset (the handler DOMControl gives). The setting keys and texts (ColumnHelper,
// ColumnIdHelper) are a hidden table: markers made from each name.
global using DOMItemBrushesType = 너.CellStyleType;

using System;
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.LadderView.Model;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Model;

namespace ScalperPriceLadder.Columns
{
    /// <summary>A column fed by the model's recent cumulative levels: the side (level type) it shows and whether it feeds
    /// on the cache now.</summary>
    internal interface IScalperColumnBase : 너.IScalperCacheClientRenderer
    {
        RecentCumulativeLevelType LevelType { get; }
    }

    /// <summary>How a column's cells stand in it.</summary>
    internal enum ColumnCelllHorisontalAllignment
    {
        Left,
        Center,
        Right
    }

    /// <summary>How a value is shown: its text alone, or with a bar to scale behind it.</summary>
    internal enum ValueVisualisationType
    {
        Text,
        Histogram
    }

    /// <summary>A DOM column under the names of the ScalperPriceLadder columns.</summary>
    internal abstract class ScalperColumnBase : TradingPlatform.PresentationLayer.Plugins.Scalper.ScalperColumnBase
    {
        private Action<RecentCumulativeLevelType> providerReset;
        private Action<RecentCumulativeLevelType> dataProvider;

        protected ScalperColumnBase(ScalperGeneralSettings settings, Level2ModelBase model, IModifierKeys modifierKeys) : base(settings, model, modifierKeys)
        {
        }

        /// <summary>The ladder model (rows, row height, symbol).</summary>
        protected Level2ModelBase ScalperObject => this.Level2Model;

        /// <summary>The model of the recent levels traded and the direction of the last price (the DOM model).</summary>
        protected DOMDataModelBase EmulatorBasedHelper => this.DomModel;

        /// <summary>The general settings (fonts, value formatting).</summary>
        protected ScalperGeneralSettings LayoutManager => this.GeneralSettings;

        protected StringFormat roughTextFormat => this.stringFormat;

        /// <summary>The widest text drawn (with its padding).</summary>
        protected int PriceColumnTextSize { get => this.낒낻냲; set => this.낒낻냲 = value; }

        public ColumnCelllHorisontalAllignment CellHorisontalAllignment
        {
            get => this.ContentAligment == NativeAlignment.Right ? ColumnCelllHorisontalAllignment.Right : this.ContentAligment == NativeAlignment.Center ? ColumnCelllHorisontalAllignment.Center : ColumnCelllHorisontalAllignment.Left;
            set => this.ContentAligment = value == ColumnCelllHorisontalAllignment.Right ? NativeAlignment.Right : value == ColumnCelllHorisontalAllignment.Center ? NativeAlignment.Center : NativeAlignment.Left;
        }

        public ValueVisualisationType ValueVisualisationType { get; set; }

        public bool LastVisible { get; set; }

        /// <summary>The row's text brush.</summary>
        protected virtual Brush GetForeBrush(int rowIndex) => this.GetFontBrush(rowIndex);

        /// <summary>The brushes the row is configured with (its highlight), or none.</summary>
        protected 너.CellStyle GetConfiguredDOMItemBrushes(ScalperDataItemBase item) => this.GetCellStyle(item);

        /// <summary>Brackets a cell (the last trade's row).</summary>
        protected void ShowLastTradeBorders(Graphics gr, Rectangle cell, Pen pen) => this.DrawBracket(gr, cell, pen);

        /// <summary>Fills the row behind a value: in histogram mode a bar as long as the value's share of the greatest
        /// shown (from the right in a right-aligned column), else the whole row.</summary>
        protected void AllocateDataBackBrush(Graphics gr, double value, double min, double max, SolidBrush brush, ref Rectangle rectangle)
        {
            if (this.ValueVisualisationType == ValueVisualisationType.Histogram && max > 0)
            {
                int width = (int)Math.Round(rectangle.Width * Math.Min(1, Math.Abs(value) / max));
                if (this.CellHorisontalAllignment == ColumnCelllHorisontalAllignment.Right)
                    rectangle.X = rectangle.Right - width;
                rectangle.Width = width;
            }
            gr.FillRectangle(brush, rectangle);
        }

        /// <summary>The column's menu: a reset of the levels of its side.</summary>
        public virtual IEnumerable<NativeMenuItem> GetMenuItems()
            => new[] { new NativeMenuItem { Text = loc._(ColumnHelper.ResetText, null, ColumnHelper.LadderView), Action = _ => this.providerReset?.Invoke(((IScalperColumnBase)this).LevelType) } };

        public override IEnumerable<NativeMenuItem> 냭() => this.GetMenuItems();

        public void SubscribeProviderReset(Action<RecentCumulativeLevelType> handler) => this.providerReset += handler;

        public void DetachProviderReset(Action<RecentCumulativeLevelType> handler) => this.providerReset -= handler;

        /// <summary>The control's request of the levels (nothing raises it: the column reads the model's levels).</summary>
        public void SubscribeDataProvider(Action<RecentCumulativeLevelType> handler) => this.dataProvider += handler;

        public void DetachDataProvider(Action<RecentCumulativeLevelType> handler) => this.dataProvider -= handler;
    }

    /// <summary>The columns' setting keys and texts (a hidden table: markers made from each name).</summary>
    internal static class ColumnHelper
    {
        public const string LadderView = "{ColumnHelper.LadderView}";
        public const string ColumnSettingsGroup = "{ColumnHelper.ColumnSettingsGroup}";
        public const string ResetText = "{ColumnHelper.ResetText}";
        public const string ShowCumulativeChart = "{ColumnHelper.ShowCumulativeChart}";
        public const string ShowBothCumulativeCharts = "{ColumnHelper.ShowBothCumulativeCharts}";
        public const string BidCumulativeColumnName = "{ColumnHelper.BidCumulativeColumnName}";
        public const string BidCumulativeColumnDesc = "{ColumnHelper.BidCumulativeColumnDesc}";
        public const string AskCumulativeColumnName = "{ColumnHelper.AskCumulativeColumnName}";
        public const string AskCumulativeColumnDesc = "{ColumnHelper.AskCumulativeColumnDesc}";
        public const string ForeColorText = "{ColumnHelper.ForeColorText}";
        public const string BackColorText = "{ColumnHelper.BackColorText}";
        public const string BorderColorText = "{ColumnHelper.BorderColorText}";
        public const string DefaultColorsSettingName = "{ColumnHelper.DefaultColorsSettingName}";
        public const string DefaultColorsText = "{ColumnHelper.DefaultColorsText}";
        public const string HighlightLastTradeSettingName = "{ColumnHelper.HighlightLastTradeSettingName}";
        public const string HighlightLastTradeText = "{ColumnHelper.HighlightLastTradeText}";
        public const string NeutralTradeColorsSettingName = "{ColumnHelper.NeutralTradeColorsSettingName}";
        public const string NeutralTradeColorsText = "{ColumnHelper.NeutralTradeColorsText}";
        public const string NeutralTradeBorderSettingName = "{ColumnHelper.NeutralTradeBorderSettingName}";
        public const string NeutralTradeBorderText = "{ColumnHelper.NeutralTradeBorderText}";
        public const string UpTradeColorsSettingName = "{ColumnHelper.UpTradeColorsSettingName}";
        public const string UpTradeColorsText = "{ColumnHelper.UpTradeColorsText}";
        public const string UpTradeBorderSettingName = "{ColumnHelper.UpTradeBorderSettingName}";
        public const string UpTradeBorderText = "{ColumnHelper.UpTradeBorderText}";
        public const string DownTradeColorsSettingName = "{ColumnHelper.DownTradeColorsSettingName}";
        public const string DownTradeColorsText = "{ColumnHelper.DownTradeColorsText}";
        public const string DownTradeBorderSettingName = "{ColumnHelper.DownTradeBorderSettingName}";
        public const string DownTradeBorderText = "{ColumnHelper.DownTradeBorderText}";
    }

    /// <summary>The columns' ids in saved layouts (a hidden table: markers).</summary>
    internal static class ColumnIdHelper
    {
        public const string BidColumnId = "{ColumnIdHelper.BidColumnId}";
        public const string AskColumnId = "{ColumnIdHelper.AskColumnId}";
    }
}
