/*
 * Holds the display text and the underlying value of one option in a toolbar drop-down popup; the
 * text is localised once, when the option is built.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart.ToolbarToolTypes
{
    internal class ToolbarMenuOption
    {
        private readonly string text;
        private readonly object value;
        public string Text { get => this.text; }
        public object Value { get => this.value; }

        public ToolbarMenuOption(string text, object value)
        {
            this.text = TradingPlatform.BusinessLayer.loc.@_(text, null, g.qf.낭냡());
            this.value = value;
        }

    }
}
