using System;
using TradingPlatform.BusinessLayer;
using System.Drawing;

namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers
{
    /// <summary>
    /// Represents class for user interaction and open strategy dialog.
    /// </summary>
    public class StrategyLookupViewController : ScriptInfoLookupViewController<StrategyInfo>
    {
        /// <summary>
        /// The <see cref="StrategyLookupViewController"/> constructor.
        /// </summary>
        /// <param name="bindedObject">The object to whom will be binded.</param>
        /// <param name="elementId">The current group control identifier on the architect form.</param>
        public StrategyLookupViewController(IHtmlBindable bindedObject, string elementId) : base(bindedObject, elementId)
        {
        }

        /// <inheritdoc/>
        protected override void ShowLookupPlugin(Point position, Action<StrategyInfo> callback)
        {
            // Opens the "StrategyLookup" plugin, passing the callback that receives the chosen
            // strategy and the screen position.
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
            {
                Name = "StrategyLookup",
                Parameters = new PluginParameters("callback", callback).Add("position", position),
            });
        }
    }
}
