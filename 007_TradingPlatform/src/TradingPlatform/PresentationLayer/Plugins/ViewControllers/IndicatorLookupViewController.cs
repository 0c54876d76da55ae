/*
 * Opens the StudiesProviderLookup plugin at the given position for choosing an indicator. The
 * typed callback is passed as a plain object under the IndicatorProvider key, together with the
 * position.
 */
namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers
{
    using TradingPlatform.BusinessLayer;

    public class IndicatorLookupViewController : ScriptInfoLookupViewController<IndicatorInfo>
    {
        public IndicatorLookupViewController(IHtmlBindable bindedObject, string elementId)
            : base(bindedObject, elementId)
        {
        }

        protected override void ShowLookupPlugin(System.Drawing.Point position, System.Action<IndicatorInfo> callback)
        {
            PluginParameters parameters = new PluginParameters("IndicatorProvider", (object)callback)
                .Add("Position", position);

            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
            {
                Name = "StudiesProviderLookup",
                Parameters = parameters
            });
        }
    }
}
