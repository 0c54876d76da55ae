/*
 * Renders a traded-volume ladder column for one side, fixed at construction. Buy creates only the
 * limit-order color holder and Sell only the stop-order holder; any other side throws. IsSuitable
 * keeps only trading objects of the column's side, and the header text follows the side. The
 * Settings getter exposes the created holder's two color pairs under the limit or stop keys, and
 * the setter reads those keys back before refreshing every row model.
 */
using System;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Model;
using TradingPlatform.PresentationLayer.Renderers.LadderView;
using TradingPlatform.BusinessLayer;
using CustomScalper.Settings;

namespace CustomScalper.Renderers
{
    internal sealed class TradedVolumeColumnRenderer : ScalperColumnRenderer
    {
        public override string ColumnId
        {
            // String.Format writes the enum by name, so the id is the constant followed by the
            // side's name, for example the constant plus "Buy". Buy and Sell columns therefore get
            // different ids.
            get { return String.Format("{0}{1}", StringConstants.TradedVolumeCol, RendererType); }
        }

        /// <summary>
        /// Readonly and set once in the constructor, so a renderer never changes side.
        /// </summary>
        private readonly Side _renderType;
        public Side RendererType
        {
            get { return _renderType; }
        }

        public TradedVolumeColumnRenderer(
            ScalperGeneralSettings renderSettings,
            DOMDataModelBase dataModel,
            Side rendererType,
            IGetOrderParameters getParameters,
            StringModelsPopup popup,
            IModifierKeys keys,
            System.Action redraw,
            SmartViewStrings strings)
            : base(renderSettings, dataModel, getParameters, popup, keys, redraw, strings)
        {
            _renderType = rendererType;

            // Which holder exists encodes the side; the Settings getter checks for null to decide
            // which pair items to add.
            switch (RendererType)
            {
                case Side.Buy:
                    _colorLimitOrders = new ColumnColors();
                    break;
                case Side.Sell:
                    _colorStopOrders = new ColumnColors();
                    break;
                default:
                    // Any Side value other than Buy or Sell stops construction.
                    throw new Exception(StringConstants.ScalperTradesRendererExceptionSupportsOnlyBuySellColumns);
            }
        }

        public override void Localize()
        {
            base.Localize();
            // Any side other than Buy gets the sell header; the constructor already limits the
            // side to Buy or Sell.
            DefaultHeaderText = RendererType == Side.Buy ? loc._(StringConstants.TradedBuyVolumeCol) : loc._(StringConstants.TradedSellVolumeCol);
        }

        protected override bool IsSuitable(ITradingObject to)
        {
            // Filters by side only; the kind of order is not inspected.
            return to.Side == RendererType;
        }

        /// <summary>
        /// Returns a collection of settings
        /// </summary>
        public override System.Collections.Generic.IList<SettingItem> Settings
        {
            get
            {
                // Both sides label their items with the same traded-volume texts while the keys
                // differ: limit keys for Buy, stop keys for Sell.
                var items = base.Settings;
                var group = new SettingItemSeparatorGroup(string.Empty, 100);

                if (_colorLimitOrders != null)
                {
                    // The named item pairs Color1 text with Color2 background; the BG item pairs
                    // Color4 text with Color3 background, and the setter reverses this mapping.
                    items.Add(new SettingItemPairColor(StringConstants.LimitOrders,
                        new PairColor(_colorLimitOrders.Color1, _colorLimitOrders.Color2, loc._(StringConstants.Text), loc._(StringConstants.Background))) { SeparatorGroup = group, SortIndex = 200, Text = loc._(StringConstants.TradedVolumeColor) });
                    items.Add(new SettingItemPairColor(StringConstants.LimitOrdersBG,
                        new PairColor(_colorLimitOrders.Color4, _colorLimitOrders.Color3, loc._(StringConstants.Text), loc._(StringConstants.Background))) { SeparatorGroup = group, SortIndex = 200, Text = loc._(StringConstants.TradedVolumeColorBG) });
                }
                if (_colorStopOrders != null)
                {
                    items.Add(new SettingItemPairColor(StringConstants.StopOrders,
                        new PairColor(_colorStopOrders.Color1, _colorStopOrders.Color2, loc._(StringConstants.Text), loc._(StringConstants.Background))) { SeparatorGroup = group, SortIndex = 200, Text = loc._(StringConstants.TradedVolumeColor) });
                    items.Add(new SettingItemPairColor(StringConstants.StopOrdersBG,
                       new PairColor(_colorStopOrders.Color4, _colorStopOrders.Color3, loc._(StringConstants.Text), loc._(StringConstants.Background))) { SeparatorGroup = group, SortIndex = 200, Text = loc._(StringConstants.TradedVolumeColorBG) });
                }

                // Base items are hidden too, not only the color items.
                if (Hidden)
                {
                    foreach (var item1 in items)
                    {
                        item1.VisibilityMode = VisibilityMode.Hidden;
                    }
                }

                return items;
            }
            set
            {
                // Each key is looked up on its own after the base settings are applied. A missing
                // key, or a value that is not a PairColor, leaves that holder's colors as they
                // were.
                base.Settings = value;

                var itemColorLimitOrders = value.GetItemByName(StringConstants.LimitOrders) as SettingItemPairColor;
                if (itemColorLimitOrders is not null)
                {
                    if (itemColorLimitOrders.Value is PairColor color)
                    {
                        _colorLimitOrders.Color1 = color.Color1;
                        _colorLimitOrders.Color2 = color.Color2;
                    }
                }

                var itemColorLimitOrdersBG = value.GetItemByName(StringConstants.LimitOrdersBG) as SettingItemPairColor;
                if (itemColorLimitOrdersBG is not null)
                {
                    if (itemColorLimitOrdersBG.Value is PairColor colorBG)
                    {
                        _colorLimitOrders.Color4 = colorBG.Color1;
                        _colorLimitOrders.Color3 = colorBG.Color2;
                    }
                }

                var itemColorStopOrders = value.GetItemByName(StringConstants.StopOrders) as SettingItemPairColor;
                if (itemColorStopOrders is not null)
                {
                    if (itemColorStopOrders.Value is PairColor color)
                    {
                        _colorStopOrders.Color1 = color.Color1;
                        _colorStopOrders.Color2 = color.Color2;
                    }
                }

                var itemColorStopOrdersBG = value.GetItemByName(StringConstants.StopOrdersBG) as SettingItemPairColor;
                if (itemColorStopOrdersBG is not null)
                {
                    if (itemColorStopOrdersBG.Value is PairColor colorBG)
                    {
                        _colorStopOrders.Color4 = colorBG.Color1;
                        _colorStopOrders.Color3 = colorBG.Color2;
                    }
                }

                // Row models get OnThemeChanged once, after all pairs are read.
                foreach (var rowColumnModel in _rows.Values)
                {
                    rowColumnModel.OnThemeChanged();
                }
            }
        }


    }
}
