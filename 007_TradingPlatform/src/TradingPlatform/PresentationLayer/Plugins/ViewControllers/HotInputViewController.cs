/*
 * Drives a button whose label comes from Title: setting a new title writes it as the button
 * element's inner HTML and toggles the "default" CSS class, so the button is styled differently
 * while it shows DefaultTitle. The controller's main element is the element id plus "_Alert", not
 * the button element.
 */
namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers
{
    public partial class HotInputViewController : ButtonViewController
    {
        public string DefaultTitle { get; set; } = "Select order type..";
        private string title;
        public string Title
        {
            get
            {
                return this.title;
            }
            set
            {
                // Assigning the same title again returns early, so no class change or HTML update
                // is sent.
                if (this.title == value)
                {
                    return;
                }
                this.title = value;

                if (this.title == this.DefaultTitle)
                {
                    this.AddClass(buttonOrderDefaultClass);
                }
                else
                {
                    this.RemoveClass(buttonOrderDefaultClass);
                }

                this.BindedObject.UpdateHtml(this.ButtonElementId, HtmlAction.SetInnerHtml, this.title);
            }
        }

        private static string buttonOrderDefaultClass = "default";
        private readonly string ButtonElementId;
        private readonly string MainButtonId;

        protected override string MainElementId
        {
            get
            {
                return this.MainButtonId;
            }
        }

        public HotInputViewController(IHtmlBindable bindedObject, string elementId) : base(bindedObject, elementId)
        {
            this.ButtonElementId = this.ElementId + buttonPostfix;
            this.MainButtonId = this.ElementId + "_Alert";
        }
    }
}
