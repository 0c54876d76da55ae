// The drawing toolbar's button of a line's colour is src/TradingPlatform/PresentationLayer's LineOptionsColorItem (the toolbar names it
// LineColorToolButton); its colour button base 냣.냣넉 is absent: written from its calls, as the toolbar's other colour
// buttons work (the colour under the button; a click opens the drawing's settings, where the colour is picked; a colour
// set on the button goes to the drawing, undoably).
global using LineColorToolButton = TradingPlatform.PresentationLayer.Plugins.SimulationEnvironmentControls.Views.LineOptionsColorItem;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins.ChartTools;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Drawings;

namespace 냣
{
    internal abstract class 냣넉 : SettingToolButton
    {
        /// <summary>The button's setting, set first (the setting property's setter compares with the one held).</summary>
        protected SettingItem 낒냡냜
        {
            set
            {
                this.settingItem = value;
                this.DefaultText = value?.Text ?? value?.Name ?? string.Empty;
            }
        }

        public abstract Color Color { get; protected set; }

        /// <summary>Sets the drawing's setting of that name.</summary>
        protected void 낿(string name, object value) => this.UpdateSettingValue(name, value);

        public override Rectangle Draw(Graphics gr, Point location, bool isHovered)
        {
            var rect = base.Draw(gr, location, isHovered);
            ToolbarCommands.DrawSwatch(gr, rect, this.Color, rect.X + 3, rect.Width - 6);
            return rect;
        }

        public override void ProcessAction() => ToolbarCommands.Run(this.Renderer, new ShowSelectedDrawingSettingsChartCommand(this.Renderer.Chart, this.ToolView));
    }
}
