/*
 * Fills its element with one localized message built with string.Format. The two arguments are
 * placed into the template returned by loc._, so that template must not use placeholder indices
 * above {1}, or Format throws.
 */
namespace TradingPlatform.PresentationLayer.Plugins.Hotkeys
{
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
    using 넎;

    internal class EmptyTemplateViewController : TemplateViewController
    {
        public EmptyTemplateViewController(IHtmlBindable bindedObject, string elementName = "hotkey_empty", string cssClass = null)
            : base(bindedObject, elementName, cssClass)
        { }

        protected override void OnPopulate()
        {
            base.OnPopulate();
            this.BindedObject.UpdateHtml(
                ElementId,
                HtmlAction.SetInnerHtml,
                string.Format(
                    loc._(g.qf.냀냏(), null, g.qf.냀널()),
                    g.qf.냀냢(),
                    g.qf.냀냙()));
        }
    }
}
