/*
 * Shows a parse error as a header and a description. Each internal setter stores its text and
 * immediately pushes it into the HTML element ElementId + ":title" or ElementId + ":description",
 * so the page updates on assignment. The getters return the last text assigned.
 */
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace HistoryImportFromFileScreenPlugin
{
    internal class ParsingFileErrorViewController : ViewController
    {
        /// <summary>
        /// The main element is this controller's own ElementId, the same prefix the title and
        /// description ids are built from.
        /// </summary>
        protected override string MainElementId
        {
            get { return this.ElementId; }
        }

        private string errorHeader;
        private string errorDescription;


        public string ErrorHeader
        {
            get
            {
                return errorHeader;
            }
            internal set
            {
                this.errorHeader = value;
                this.BindedObject.UpdateHtml(this.ElementId + ":title", HtmlAction.Text, errorHeader);
            }
        }

        public string ErrorDescription
        {
            get
            {
                return errorDescription;
            }
            internal set
            {
                errorDescription = value;
                this.BindedObject.UpdateHtml(this.ElementId + ":description", HtmlAction.Text, errorDescription);
            }
        }

        public ParsingFileErrorViewController(IHtmlBindable bindedObject, string elementId) : base(bindedObject, elementId)
        {

        }
    }
}
