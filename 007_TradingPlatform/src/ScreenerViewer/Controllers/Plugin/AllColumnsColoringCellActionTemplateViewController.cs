/*
 * Variant of the coloring-cell action template that, once the base has filled the column menu from
 * settings, checks every column item and hides the column filter button, so only the two color
 * pickers stay visible.
 */
using EmulatorBasedHelper.Plugins;
using System.Collections.Generic;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.CustomActions;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers.TableFilterControllers;
using TradingPlatform.BusinessLayer.Utils;

namespace ScreenerViewer.Controllers.Plugin {
    class AllColumnsColoringCellActionTemplateViewController : CloringCellActionTemplateViewController
    {
        public AllColumnsColoringCellActionTemplateViewController(IHtmlBindable bindedObject, CustomActionType actionType, ActionWrapper actionWrapper, List<ColumnBaseInformation> columns, string parentId = null) : base(bindedObject, actionType, actionWrapper, columns, parentId)
        {
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();
         
            // Runs after base.OnPopulate has filled the menu; the selection count text set there
            // is not refreshed here.
            filterButton.filterMenu.Items.ForEach(x => {
                x.IsChecked = true;
            });

            filterButton.Hide();
        }
    }
}
