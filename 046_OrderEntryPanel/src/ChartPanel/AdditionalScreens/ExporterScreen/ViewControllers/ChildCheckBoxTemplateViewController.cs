/*
 * Binds one child checkbox row to a single export column: it adds the child styling to the row,
 * shows the column's Visible flag when populated, and writes each toggle back to that flag.
 */
using ChartPanel.Export;
using TradingPlatform.PresentationLayer.Exporting;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace ChartPanel.AdditionalScreens.ExporterScreen.ViewControllers
{
    internal sealed class ChildCheckBoxTemplateViewController : RootCheckBoxTemplateViewController
    {
        private readonly ExporterColumn column;

        public ChildCheckBoxTemplateViewController(IHtmlBindable bindedObject, ExporterColumn element, string parentId)
            : base(bindedObject, parentId)
        {
            column = element;
        }

        protected override void OnInitialize()
        {
            base.OnInitialize();
            // The "checkboxChild" class tells this row apart from its parent row in the markup.
            BindedObject.UpdateHtml(ElementId, HtmlAction.AddClass, "checkboxChild");
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();
            // Reloads the checkbox from the column so that the row reflects the column's current
            // Visible value.
            checkbox.Checked = column.Visible;
        }

        protected override void Checkbox_ValueChanged(ViewController viewController)
        {
            base.Checkbox_ValueChanged(viewController);

            // The base handler runs first, and then the column's Visible flag follows the new
            // checkbox state.
            column.Visible = checkbox.Checked;
        }
    }
}
