/*
 * Draws a one-pixel grid over a ladder: vertical lines at the right edge of each visible column
 * and horizontal lines at each row boundary. The mode held in 낒넑냂 chooses which lines are drawn,
 * and 낒냶낻 draws both. The pen is rebuilt whenever GridColor is assigned, which happens on a theme
 * change and when settings are applied. The Settings getter publishes the color and the mode, and
 * the setter reads them back under the same keys before passing the list to the base class.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Renderers.LadderView.Model;

namespace 넎
{
    internal class LadderViewRendererGrid : 냣.LadderDataRendererBase
    {
        private Color gridColor;

        private Pen gridPen;

        private Color GridColor
        {
            get
            {
                return gridColor;
            }

            set
            {
                gridColor = value;
                // gridPen exists only after GridColor has been assigned once, so Draw depends on a
                // theme change or a settings load having happened first.
                gridPen = new Pen(gridColor, 1);
            }
        }

        public List<DOMColumns.DOMColumnBase> 낒넑냬 = new List<DOMColumns.DOMColumnBase>();

        public 너.너낸 낒넑냂 = 너.너낸.낒냶낻;

        public LadderViewRendererGrid(Level2ModelBase renderer) : base(renderer)
        {
        }

        public override void Draw(Graphics gr)
        {
            base.Draw(gr);

            if (낒넑냂 == 너.너낸.낒냶낾 || 낒넑냂 == 너.너낸.낒냶낻)
            {
                for (var i = 0; i < 낒넑냬.Count; i++)
                {
                    var column = 낒넑냬[i];

                    if (!column.Visible)
                        continue;

                    // Each line spans the renderer's full height at the column's right x.
                    gr.DrawLine(gridPen, column.Rectangle.Right, Rectangle.Top, column.Rectangle.Right, Rectangle.Bottom);
                }
            }

            if (낒넑냂 == 너.너낸.낒냶낓 || 낒넑냂 == 너.너낸.낒냶낻)
            {
                for (var i = 0; i < 낒날넎.ItemsCount; i++)
                {
                    // Rows are stacked from the top. For example, Y 10, Tick_HeightPixel 18 and i
                    // 3 put the line at 64.
                    var top = Rectangle.Y + (i * 낒날넎.Tick_HeightPixel);
                    gr.DrawLine(gridPen, Rectangle.Left, top, Rectangle.Right, top);
                }
            }
        }

        public override void OnThemeChanged()
        {
            base.OnThemeChanged();
            GridColor = TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.PrimaryBackColor;
        }

        public override IList<SettingItem> Settings
        {
            get
            {
                var list = base.Settings;

                list.Add(new SettingItemColor(g.qf.넄냔(), GridColor, 30)
                {
                    Text = loc._(g.qf.넄냦(), null, g.qf.넄냳())
                });

                var list2 = new List<SelectItem>();
                // Each enum value becomes an option whose value is its integer, so the current
                // mode can be picked by that integer below.
                foreach (너.너낸 value in Enum.GetValues(typeof(너.너낸)))
                {
                    list2.Add(new SelectItem(value.GetDescription(), (int)value)
                    {
                        Text = loc._(value.GetDescription(), null, g.qf.넄냳())
                    });
                }

                list.Add(new SettingItemSelectorLocalized(g.qf.넄넋(), list2.GetItemByValue((int)낒넑냂), list2, 0)
                {
                    Text = loc._(g.qf.냬냖(), null, g.qf.넄냳()),
                    SortIndex = 20
                });

                return list;
            }

            set
            {
                var settingsHolder = new SettingsHolder(value);
                if (settingsHolder.TryGetValue(g.qf.넄냔(), out var value2))
                {
                    GridColor = (Color)value2.Value;
                }

                if (settingsHolder.TryGetValue(g.qf.넄넋(), out value2))
                {
                    // The stored value is a SelectItem, and its integer value is cast back to the
                    // enum.
                    낒넑냂 = (너.너낸)(int)((SelectItem)value2.Value).Value;
                }

                base.Settings = value;
            }
        }
    }
}
