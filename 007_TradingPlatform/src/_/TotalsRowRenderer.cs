/*
 * Draws a totals row across the given columns, giving each column a cell at its own X and width
 * and the row's Y and height, and leaving the painting of each cell to TotalCellPainter.
 * OnThemeChanged sets the row colors and the default string format and drops any custom font. The
 * Settings getter adds visibility, font and color items, and the setter reads them back.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using System.Drawing;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Model;
using TradingPlatform.PresentationLayer.Renderers.LadderView.Model;

namespace 냤
{
    sealed class TotalsRowRenderer: 넎.LadderRendererBase
    {
        private Font customFont;
        private StringFormat stringFormat;
        private 너.TotalCellPainter painter;
        /// <summary>
        /// The caller passes in this list and keeps ownership of it; columns added to it later are
        /// drawn too.
        /// </summary>
        private readonly List<DOMColumns.DOMColumnBase> columns;

        public TotalsRowRenderer(ScalperGeneralSettings settings, Level2ModelBase model, List<DOMColumns.DOMColumnBase> columns)
            : base(settings, model) {
            this.columns = columns;
            painter = new 너.TotalCellPainter();
        }

        public override void Draw(Graphics gr) {
            if (!Visible) {
                return;
            }
            base.Draw(gr);
            // The base drawing still runs, but the row background and cells are skipped when 낒날넎
            // is null.
            if (낒날넎 == null) {
                return;
            }
            // Without a custom font, the shared main text font is used.
            Font font = customFont ?? 낒넑낤.MainTextFont;
            gr.FillRectangle(backBrush, Rectangle);
            for (int i = 0; i < columns.Count; i++) {
                DOMColumns.DOMColumnBase item = columns[i];
                Rectangle cellRect = new Rectangle(item.Rectangle.X, Rectangle.Y, item.Rectangle.Width, Rectangle.Height);
                painter.Draw(gr, item, cellRect, foreBrush, font, stringFormat);
            }
        }

        public override void OnThemeChanged() {
            base.OnThemeChanged();
            // A theme change discards the custom font, so the main text font applies until
            // Settings is set again.
            customFont = null;
            ForeColor = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
            BackColor = Application.Instance.Themes.SelectedTheme.PrimaryBackColor;
            stringFormat = new StringFormat {
                Alignment = StringAlignment.Center,
                LineAlignment = StringAlignment.Center,
                Trimming = StringTrimming.EllipsisCharacter,
                FormatFlags = StringFormatFlags.NoWrap
            };
        }

        /// <summary>
        /// Three items are appended to the base list in one separator group, with sort indexes 10,
        /// 15 and 20. The font and color items carry a relation on the g.qf.냫() key with the value
        /// true, so they are shown only while the visibility item is on.
        /// </summary>
        public override IList<SettingItem> Settings {
            get {
                IList<SettingItem> settings = base.Settings;
                SettingItemRelationVisibility relation = new SettingItemRelationVisibility(g.qf.냫(), new object[1]{ true }
                );
                SettingItemSeparatorGroup separatorGroup = new SettingItemSeparatorGroup(string.Empty, 27);
                settings.Add(new SettingItemBoolean(g.qf.냫(), Visible, 10) {
                    Text = loc._(g.qf.냋낡(), null, g.qf.냋낲()),
                    SeparatorGroup = separatorGroup
                });
                settings.Add(new SettingItemFont(g.qf.냋낕(), customFont, 0) {
                    Text = loc._(g.qf.난냑(), null, g.qf.냋낲()),
                    Relation = relation,
                    SortIndex = 15,
                    UseGeneral = true,
                    SeparatorGroup = separatorGroup
                });
                settings.Add(new SettingItemPairColor(g.qf.냋낢(), new PairColor(ForeColor, BackColor, loc._(g.qf.냔(), null, g.qf.냋낲()), loc._(g.qf.냦(), null, g.qf.냋낲())), 0) {
                    Text = loc._(g.qf.냋낶(), null, g.qf.냋낲()),
                    Relation = relation,
                    SortIndex = 20,
                    SeparatorGroup = separatorGroup
                });
                return settings;
            }
            // The base settings are applied first. Each of the three items then changes its
            // property only when it is present in the list. A font item whose value is null clears
            // the custom font.
            set {
                base.Settings = value;
                if (SettingItemExtensions.GetItemByName(value, g.qf.냫()) is SettingItemBoolean settingItemBoolean) {
                    Visible = (bool)settingItemBoolean.Value;
                }
                PairColor obj = (SettingItemExtensions.GetItemByName(value, g.qf.냋낢()) as SettingItemPairColor)?.Value as PairColor;
                if (obj != null) {
                    ForeColor = obj.Color1;
                    BackColor = obj.Color2;
                }
                SettingItem itemByName = SettingItemExtensions.GetItemByName(value, g.qf.냋낕());
                if (itemByName != null) {
                    customFont = (Font)itemByName.Value;
                }
            }
        }
    }
}
