/*
 * Renders one drawing-tool row: an icon, a localized name and a star that marks the tool as a
 * favorite. On initialize, the star shows whether FavoriteDrawingsManager already lists this type,
 * and the icon element gets the CSS class the manager supplies for the type. Toggling the star
 * adds the tool to the manager's favorites or removes it. Clicking the row starts creation of that
 * drawing on the chart through the chart's command processor, then raises ValueChanged. The child
 * controls are addressed by the row's element id plus a suffix and are disposed before the base.
 */
using System;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Drawings;

namespace ChartPanel.AdditionalScreens.FavoriteDrawingsScreen
{
    internal class DrawingViewController : TemplateViewController
    {
        private const string TEMPLATE = "Drawing";
        private const string ID_ICON = "Icon";
        private const string ID_NAME = "Name";
        private const string ID_STAR = "star";

        private readonly DrawingType type;
        private readonly LabelViewController nameLabel;
        private readonly StarController star;
        private readonly Chart chart;

        public DrawingViewController(IHtmlBindable bindedObject, DrawingType type, Chart chart, string parentId = null) : base(bindedObject, TEMPLATE, parentId)
        {
            this.type = type;
            this.nameLabel = new LabelViewController(base.BindedObject, ElementId + ":" + ID_NAME);
            this.star = new StarController(base.BindedObject, ElementId + ":" + ID_STAR);
            this.chart = chart;
        }

        protected override void OnInitialize()
        {
            base.OnInitialize();
            nameLabel.Initialize();
            // The untranslated description is set here. Localize later replaces it with the
            // translated text.
            nameLabel.Text = this.type.GetDescription();
            star.Initialize();
            // The star's first state comes from the manager's favorites as they stand at
            // initialization.
            star.IsSelected = FavoriteDrawingsManager.FavoriteTools.Contains(type);
            BindedObject.UpdateHtml(ElementId + ":" + ID_ICON, HtmlAction.Add, FavoriteDrawingsManager.GetClass(type));
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();
            nameLabel.Populate();
            star.Populate();
        }

        protected override void SubscribeEvents()
        {
            base.SubscribeEvents();
            star.OnSelectChanged += Star_OnSelectChanged;
            // The click handler is attached to the whole row element, not just the name or icon,
            // so a click anywhere on the row starts a drawing.
            BindedObject.AddEventHandler(this.ElementId, "onclick", OnClick, true, "value");
        }

        protected override void UnsubscribeEvents()
        {
            base.UnsubscribeEvents();
            star.OnSelectChanged -= Star_OnSelectChanged;
            BindedObject.RemoveEventHandler(this.ElementId, "onclick", OnClick);
        }

        public override void Dispose()
        {
            nameLabel.Dispose();
            star.Dispose();
            base.Dispose();
        }

        protected override void UpdateVisibility()
        {
            // Visibility is toggled with a "none" class: it is added when hidden and removed when
            // visible, and the element itself stays in place.
            base.BindedObject.UpdateHtml(base.ElementId, base.Visible ? HtmlAction.Remove : HtmlAction.Add, "none");
        }

        public override void Localize()
        {
            base.Localize();
            nameLabel.Text = loc._(type.GetDescription());
        }

        private void Star_OnSelectChanged()
        {
            // The manager's favorites change at once on every star toggle, with no confirmation
            // step.
            if (star.IsSelected)
            {
                FavoriteDrawingsManager.AddFavoriteTool(this.type);
            }
            else
            {
                FavoriteDrawingsManager.RemoveFavoriteTool(this.type);
            }
        }

        private void OnClick(string str, object obj)
        {
            // Creation of this drawing type starts on the chart the row was built with. The value
            // change that follows reaches the group, which passes it on.
            chart.CommandProcessor.ExecuteCommand(new CreationDrawingChartCommand(chart, type));
            OnValueChanged(null);
        }
    }

}
