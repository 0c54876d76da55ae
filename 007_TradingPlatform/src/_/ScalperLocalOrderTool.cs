/*
 * Adds one extra info-text component to the base order tool's list, at position index 2 with show
 * priority 3, painted with a brush in the theme's warning color.
 */
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Scalper;
using 냤;

namespace 냤
{
    internal sealed class ScalperLocalOrderTool : ScalperOrderTool
    {
        private Brush warningBrush;

        protected override IEnumerable<TextComponent> ToolInfoText
        {
            get
            {
                var components = base.ToolInfoText.ToList();

                components.Add(new TextComponent()
                {
                    Text = g.qf.낟냍(),
                    PositionIndex = 2,
                    ShowPriority = 3,
                    TextBrush = warningBrush
                });

                return components;
            }
        }

        public ScalperLocalOrderTool(IOrder order, TradingObjectsRendererBase context) : base(order, context)
        {
        }

        public override void OnThemeChanged()
        {
            base.OnThemeChanged();

            // warningBrush is created only here. Until the first theme change, the extra component
            // carries a null brush.
            warningBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.WarningColor);
        }
    }
}
