/*
 * Renders a ladder column that accepts every trading object and lets the user pick text and
 * background colors for limit-order, stop-order and smart rows. The constructor creates three
 * ColumnColors holders. The Settings getter turns each holder into two pair-color items added to
 * the base settings. The setter reads the same keys back into the holders and then calls
 * OnThemeChanged on every row model. OnThemeChanged overwrites the smart holder from the selected
 * theme, so a theme switch replaces user-picked smart colors until settings are applied again.
 */
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Model;
using TradingPlatform.PresentationLayer.Renderers.LadderView;
using TradingPlatform.BusinessLayer;
using CustomScalper.Settings;

namespace CustomScalper.Renderers
{
    /// <summary>
    /// The getter and setter use the same six keys, so a key added or renamed in one must be
    /// matched in the other.
    /// </summary>
    internal sealed class SmartColumnRenderer : ScalperColumnRenderer
    {
        public override string ColumnId
        {
            get { return StringConstants.SmartColumn; }
        }

        public SmartColumnRenderer(
            ScalperGeneralSettings renderSettings,
            DOMDataModelBase dataModel,
            IGetOrderParameters getParameters,
            StringModelsPopup popup,
            IModifierKeys keys,
            System.Action redraw,
            SmartViewStrings strings)
            : base(renderSettings, dataModel, getParameters, popup, keys, redraw, strings)
        {
            // The holders start with default Color values; the smart holder is filled by
            // OnThemeChanged, and all three are filled by the Settings setter.
            _colorLimitOrders = new ColumnColors();
            _colorStopOrders = new ColumnColors();
            _colorSmart = new ColumnColors();
        }

        public override void Localize()
        {
            base.Localize();
            // This runs after base localization, so this header text replaces any header the base
            // sets.
            DefaultHeaderText = loc._(StringConstants.SmartColumnHeader);
        }

        public override void OnThemeChanged()
        {
            // Color1/Color2 are the text/background of the main smart item and Color4/Color3 the
            // text/background of its BG item, the same order the Settings getter and setter use.
            // Assigning before the base call lets the base handling run with the new smart colors
            // already in place.
            _colorSmart.Color2 = Application.Instance.Themes.SelectedTheme.AccentColor;
            _colorSmart.Color1 = Application.Instance.Themes.SelectedTheme.ActiveTextColor;
            _colorSmart.Color3 = Application.Instance.Themes.SelectedTheme.InfoColor;
            _colorSmart.Color4 = Application.Instance.Themes.SelectedTheme.ActiveTextColor;
            
            base.OnThemeChanged();
        }

        protected override bool IsSuitable(ITradingObject to)
        {
            // Returning true without inspecting the object means this renderer filters out no
            // trading object.
            return true;
        }

        /// <summary>
        /// Returns a collection of settings
        /// </summary>
        public override System.Collections.Generic.IList<SettingItem> Settings
        {
            get
            {
                // The base list is extended in place and returned. All color items share one
                // unnamed separator group with sort index 100, and each item has sort index 200,
                // so they tie on sort index.
                var items = base.Settings;
                var group = new SettingItemSeparatorGroup(string.Empty, 100);

                if (_colorLimitOrders != null)
                {
                    // The named item holds Color1 as text and Color2 as background; the BG item
                    // holds Color4 as text and Color3 as background, and the setter reverses
                    // exactly this mapping.
                    items.Add(new SettingItemPairColor(StringConstants.LimitOrders,
                        new PairColor(_colorLimitOrders.Color1, _colorLimitOrders.Color2, loc._(StringConstants.Text), loc._(StringConstants.Background))) { SeparatorGroup = group, SortIndex = 200, Text = loc._(StringConstants.LimitOrders) });
                    items.Add(new SettingItemPairColor(StringConstants.LimitOrdersBG,
                        new PairColor(_colorLimitOrders.Color4, _colorLimitOrders.Color3, loc._(StringConstants.Text), loc._(StringConstants.Background))) { SeparatorGroup = group, SortIndex = 200, Text = loc._(StringConstants.LimitOrdersBG) });
                }
                if (_colorStopOrders != null)
                {
                    items.Add(new SettingItemPairColor(StringConstants.StopOrders,
                        new PairColor(_colorStopOrders.Color1, _colorStopOrders.Color2, loc._(StringConstants.Text), loc._(StringConstants.Background))) { SeparatorGroup = group, SortIndex = 200, Text = loc._(StringConstants.StopOrders) });
                    items.Add(new SettingItemPairColor(StringConstants.StopOrdersBG,
                       new PairColor(_colorStopOrders.Color4, _colorStopOrders.Color3, loc._(StringConstants.Text), loc._(StringConstants.Background))) { SeparatorGroup = group, SortIndex = 200, Text = loc._(StringConstants.StopOrdersBG) });
                }
                if (_colorSmart != null)
                {
                    items.Add(new SettingItemPairColor(StringConstants.SmartColumn,
                        new PairColor(_colorSmart.Color1, _colorSmart.Color2, loc._(StringConstants.Text), loc._(StringConstants.Background))) { SeparatorGroup = group, SortIndex = 200, Text = loc._(StringConstants.SmartColumn) });
                    items.Add(new SettingItemPairColor(StringConstants.SmartColumnBG,
                       new PairColor(_colorSmart.Color4, _colorSmart.Color3, loc._(StringConstants.Text), loc._(StringConstants.Background))) { SeparatorGroup = group, SortIndex = 200, Text = loc._(StringConstants.SmartColumnBG) });
                }
                // Every item in the list is hidden, including those that came from base.Settings.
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
                // Base settings are applied first, then each color item is looked up by key. A
                // missing key, or a value that is not a PairColor, leaves that holder's colors
                // unchanged.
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

                var itemColor2 = value.GetItemByName(StringConstants.LimitOrdersBG) as SettingItemPairColor;
                if (itemColor2 is not null)
                {
                    if (itemColor2.Value is PairColor color2)
                    {
                        _colorLimitOrders.Color4 = color2.Color1;
                        _colorLimitOrders.Color3 = color2.Color2;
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

                var itemColor4 = value.GetItemByName(StringConstants.StopOrdersBG) as SettingItemPairColor;
                if (itemColor4 is not null)
                {
                    if (itemColor4.Value is PairColor color4)
                    {
                        _colorStopOrders.Color4 = color4.Color1;
                        _colorStopOrders.Color3 = color4.Color2;
                    }
                }

                var itemColorTP = value.GetItemByName(StringConstants.SmartColumn) as SettingItemPairColor;
                if (itemColorTP is not null)
                {
                    if (itemColorTP.Value is PairColor color)
                    {
                        _colorSmart.Color1 = color.Color1;
                        _colorSmart.Color2 = color.Color2;
                    }
                }

                var itemColor6 = value.GetItemByName(StringConstants.SmartColumnBG) as SettingItemPairColor;
                if (itemColor6 is not null)
                {
                    if (itemColor6.Value is PairColor color6)
                    {
                        _colorSmart.Color4 = color6.Color1;
                        _colorSmart.Color3 = color6.Color2;
                    }
                }

                // Rows are refreshed only after all six pairs are read, so each row model gets
                // OnThemeChanged once with the complete color set.
                foreach (var rowColumnModel in _rows.Values)
                {
                    rowColumnModel.OnThemeChanged();
                }
            }
        }


    }
}
