/*
 * Shows a single modifier key as text: OnPopulate writes the label chosen by GetModifierText into
 * ElementId as inner HTML.
 */
namespace  넎
{
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
    internal class ModifiersViewController : TemplateViewController
    {
        private readonly NativeModifierKeys modifiers;
        private const string CtrlText = "CTRL";
        private const string ShiftText = "SHIFT";
        private const string AltText = "ALT";

        public ModifiersViewController(IHtmlBindable bindedObject, NativeModifierKeys modifiers, string placeholderId = "hotkey_modifier", string contextId = null) : base(bindedObject, placeholderId, contextId)
        {
            this.modifiers = modifiers;
        }

        /// <summary>
        /// Only exactly Control, Shift or Alt gets a label; None or a combination such as
        /// Control|Shift falls through to the empty string, so combined modifiers show nothing.
        /// </summary>
        private string GetModifierText()
        {
            switch (modifiers)
            {
                case NativeModifierKeys.Control:
                    return g.qf.냀냅();
                case NativeModifierKeys.Shift:
                    return g.qf.냀낞();
                case NativeModifierKeys.Alt:
                    return g.qf.냀낮();
            }

            return string.Empty;
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();
            BindedObject.UpdateHtml(ElementId, HtmlAction.SetInnerHtml, GetModifierText());
        }
    }
}
