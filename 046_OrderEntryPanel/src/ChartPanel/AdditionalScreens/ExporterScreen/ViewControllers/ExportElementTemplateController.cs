/*
 * Builds one row group for a data collector: a root checkbox labelled with the collector's name
 * and one child checkbox for each advanced export column. Checking the root sets every child.
 * Changing any child re-derives the root, which is checked when at least one child is checked. The
 * root also carries a "neutral" class while only some children are checked.
 */
using System.Collections.Generic;
using System.Linq;
using ChartPanel.Export;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace ChartPanel.AdditionalScreens.ExporterScreen.ViewControllers
{
    internal class ExportElementTemplateController : TemplateViewController
    {
        private readonly IChartDataCollector dataCollector;

        private RootCheckBoxTemplateViewController rootCheckbox;
        private readonly IList<ChildCheckBoxTemplateViewController> childElements;

        public ExportElementTemplateController(IHtmlBindable bindedObject, IChartDataCollector exporter, string parentId = null)
            : base(bindedObject, "checkboxListElement", parentId)
        {
            dataCollector = exporter;

            childElements = new List<ChildCheckBoxTemplateViewController>();
        }

        protected override void OnInitialize()
        {
            base.OnInitialize();

            rootCheckbox = new RootCheckBoxTemplateViewController(BindedObject, ElementId);
            rootCheckbox.Initialize();
            rootCheckbox.Text = dataCollector.Name;
            rootCheckbox.ValueChanged += RootCheckbox_ValueChanged;

            foreach (var column in dataCollector.AllExportColumns)
            {
                // Only AdvanceExporterColumn entries get a checkbox. Other column types are left
                // out of the row and out of the root's checked state.
                if (column is AdvanceExporterColumn advanceColumn)
                {
                    var childCheckbox = new ChildCheckBoxTemplateViewController(BindedObject, advanceColumn, ElementId);
                    childCheckbox.Initialize();
                    // Columns marked hidden still get a checkbox and still count toward the root's
                    // checked and neutral state, even though the checkbox is not shown.
                    childCheckbox.Visible = !advanceColumn.IsHidden;
                    childCheckbox.Text = advanceColumn.FormattedVisualName;
                    childCheckbox.Checked = advanceColumn.Visible;
                    childCheckbox.ValueChanged += ChildCheckbox_ValueChanged;

                    childElements.Add(childCheckbox);
                }
            }

            // Sets the root's initial state from the children's values, which were just copied
            // from the columns.
            rootCheckbox.SetCheckedState(childElements.Any(e => e.Checked));

            UpdateRootCheckboxState();
        }

        /// <summary>
        /// Detaches every handler before disposing, so a disposed checkbox cannot call back into
        /// this controller.
        /// </summary>
        public override void Dispose()
        {
            base.Dispose();

            if (rootCheckbox != null)
            {
                rootCheckbox.ValueChanged -= RootCheckbox_ValueChanged;
                rootCheckbox.Dispose();
            }

            foreach (var item in childElements)
            {
                item.ValueChanged -= ChildCheckbox_ValueChanged;
                item.Dispose();
            }
        }

        /// <summary>
        /// Pushes the root's new state to every child, then recomputes the neutral marker.
        /// </summary>
        private void RootCheckbox_ValueChanged(ViewController viewController)
        {
            if (viewController is RootCheckBoxTemplateViewController checkbox)
            {
                foreach (var child in childElements)
                {
                    child.SetCheckedState(checkbox.Checked);
                }

                UpdateRootCheckboxState();
            }
        }

        /// <summary>
        /// The root's checked state follows "any child checked". With two of three children
        /// unchecked the root stays checked, and UpdateRootCheckboxState marks it neutral.
        /// </summary>
        private void ChildCheckbox_ValueChanged(ViewController viewController)
        {
            rootCheckbox.SetCheckedState(childElements.Any(e => e.Checked));
            UpdateRootCheckboxState();
        }

        /// <summary>
        /// With three children: if one is checked, "neutral" is added. If all three are checked, or
        /// none is, the early return is skipped and "neutral" is removed.
        /// </summary>
        private void UpdateRootCheckboxState()
        {
            if (childElements.Any(e => e.Checked))
            {
                if (!childElements.All(e => e.Checked))
                {
                    rootCheckbox.AddClass("neutral");

                    return;
                }
            }

            rootCheckbox.RemoveClass("neutral");
        }
    }
}
