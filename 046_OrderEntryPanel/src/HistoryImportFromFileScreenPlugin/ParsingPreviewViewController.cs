/*
 * Renders a preview of parsed values. Populate asks the parser for fresh preview data, clears the
 * "parsing_preview_items_container" HTML, and adds one item row per column info showing its label
 * and preview. The view repopulates whenever the parser raises PreviewNeedUpdate. The parser must
 * be assigned before Populate, because OnPopulate reads it directly.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace HistoryImportFromFileScreenPlugin
{
    internal class ParsingPreviewViewController : ViewController
    {
        protected override string MainElementId
        {
            get { return this.ElementId; }
        }

        private ImportHistoryCSVFileParser cSVFileParser;

        /// <summary>
        /// The setter removes the handler from the previous parser before subscribing to the new
        /// one, so only one parser triggers repopulation.
        /// </summary>
        public ImportHistoryCSVFileParser ImportHistoryCSVFileParser
        {
            get
            {
                return cSVFileParser;
            }
            set
            {
                if (cSVFileParser != null)
                {
                    cSVFileParser.PreviewNeedUpdate -= this.ImportHistoryCSVFileParser_PreviewNeedUpdate;
                }

                cSVFileParser = value;

                this.cSVFileParser.PreviewNeedUpdate += this.ImportHistoryCSVFileParser_PreviewNeedUpdate;

            }
        }

        public ParsingPreviewViewController(IHtmlBindable bindedObject, string elementId) : base(bindedObject, elementId)
        {

        }

        protected override void OnPopulate()
        {
            base.OnPopulate();
            ImportHistoryCSVFileParser.GetPreviewData();
            var viewControllers = new List<ViewController>();
            this.BindedObject.UpdateHtml("parsing_preview_items_container", HtmlAction.Text,string.Empty);
            foreach (var item in ImportHistoryCSVFileParser.ParceColumnsInfo)
            {
                var viewController = new ParsingPreviewItemTemplateViewController(this.BindedObject, "level1Item");
                viewController.Initialize();
                viewController.Header = item.Label;
                // Disabled columns show "0" instead of their preview text.
                viewController.FormattedValue = !item.Enabled ? "0" : item.Preview;
                viewController.Populate();
                viewControllers.Add(viewController);
            }
        }

        private void ImportHistoryCSVFileParser_PreviewNeedUpdate()
        {
            Populate();
        }

        public override void Dispose()
        {
            base.Dispose();
            ImportHistoryCSVFileParser.PreviewNeedUpdate -= this.ImportHistoryCSVFileParser_PreviewNeedUpdate;
        }
    }

    /// <summary>
    /// A single preview row that writes Header into its label element and FormattedValue into its
    /// value element; both fields must be set before Populate.
    /// </summary>
    internal class ParsingPreviewItemTemplateViewController : TemplateViewController
    {

        public string Header;
        public string FormattedValue;

        public ParsingPreviewItemTemplateViewController(IHtmlBindable bindedObject, string templateName) : base(bindedObject, templateName)
        {
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();
            this.BindedObject.UpdateHtml(this.LabelId, HtmlAction.Text, Header);
            this.BindedObject.UpdateHtml(this.ValueId, HtmlAction.Text, FormattedValue);
        }

    }
}
