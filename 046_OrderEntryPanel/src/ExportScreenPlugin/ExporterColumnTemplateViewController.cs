/*
 * Binds one export column to a checkbox template. Populate copies the column's Visible flag to the
 * checkbox, and a user change writes it back and raises ValueChanged for the owner. Localize uses
 * the column header as the label. Initialize must come before Populate, so the inner checkbox is
 * set up and its handler attached.
 */
using TradingPlatform.PresentationLayer.Exporting;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace ExportScreenPlugin
{
    internal sealed class ExporterColumnTemplateViewController : TemplateViewController
    {
        private const string TEMPLATE_NAME = "checkbox";

        private readonly CheckBoxViewController checkBoxViewController;
        private readonly ExporterColumn exporterColumn;

        /// <summary>
        /// The setter changes only the checkbox; exporterColumn.Visible is written only by the
        /// ValueChanged handler.
        /// </summary>
        public bool Checked
        {
            get => this.checkBoxViewController.Checked;
            set
            {
                this.checkBoxViewController.Checked = value;
            }
        }

        public ExporterColumnTemplateViewController(IHtmlBindable bindedObject, ExporterColumn exporterColumn, string parentId = null)
            : base(bindedObject, TEMPLATE_NAME, parentId)
        {
            // The checkbox uses this template's element id, so it drives the checkbox markup this
            // template inserts.
            this.checkBoxViewController = new CheckBoxViewController(base.BindedObject, base.ElementId);
            this.exporterColumn = exporterColumn;
        }

        protected override void OnInitialize()
        {
            base.OnInitialize();

            this.checkBoxViewController.Initialize();
            this.checkBoxViewController.ValueChanged += CheckBoxViewController_ValueChanged;
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();

            this.checkBoxViewController.Populate();
            // The column's current visibility is applied after the checkbox is populated, so it is
            // what the checkbox ends up showing.
            this.checkBoxViewController.Checked = this.exporterColumn.Visible;
        }

        public override void Dispose()
        {
            this.checkBoxViewController.Dispose();

            base.Dispose();
        }

        public override void Localize()
        {
            base.Localize();

            this.checkBoxViewController.Label = this.exporterColumn.Header;
        }

        private void CheckBoxViewController_ValueChanged(ViewController viewController)
        {
            this.exporterColumn.Visible = this.checkBoxViewController.Checked;
            OnValueChanged(null);
        }
    }
}
