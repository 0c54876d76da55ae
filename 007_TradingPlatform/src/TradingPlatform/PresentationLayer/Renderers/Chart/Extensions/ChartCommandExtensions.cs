/*
 * Turns a chart command into a native menu item. The text, visibility and enabled state are copied
 * once when the item is built, and a click passes the command back to the given processor.
 * Checkable commands also get a check state taken from IsActive.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Chart;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Extensions
{
    public static class ChartCommandExtensions
    {
        public static NativeMenuItem ToNativeMenuItem(this IChartCommand command,
                                                      IChartCommandProcessor commandProcessor,
                                                      NativeMenuClickType clickType = NativeMenuClickType.Close,
                                                      string text = null)
        {
            var nativeItem = new NativeMenuItem()
            {
                Text = loc._(text ?? command.VisualName, null, g.qf.넌넌()),
                Visible = command.Visible,
                Enabled = command.Enabled,
                Action = OnClick,
                ClickType = clickType
            };

            // This local function captures command and commandProcessor, so each menu item runs
            // the command it was built from.
            void OnClick(NativeMenuItem item)
            {
                commandProcessor.ExecuteCommand(command);
            }

            if (command is ICheckable checkable)
            {
                nativeItem.IsCheckable = true;
                // Checked is a bool copied at build time, so it does not follow later changes to
                // IsActive.
                nativeItem.Checked = checkable.IsActive;
            }

            return nativeItem;
        }
    }
}
