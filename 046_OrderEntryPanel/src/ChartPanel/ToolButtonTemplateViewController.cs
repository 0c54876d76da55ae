/*
 * Shows one drawing tool as a button made from the "DrawingButton" template inside the
 * "DrawingsContainer" element of a bound HTML view. OnInitialize inserts the markup and an
 * optional separator, creates the inner ButtonViewController and adds the tool's class from
 * FavoriteDrawingsManager to the icon. Click, Behavior, Tag and Tooltip all forward to that inner
 * button, so OnInitialize must run before they are used. Dispose removes the inserted elements.
 */
using System;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace ChartPanel
{
    internal class ToolButtonTemplateViewController : TemplateViewController
    {
        private const string PARENT_ID = "DrawingsContainer";
        private const string TEMPLATE = "DrawingButton";
        private const string ID_SEPRATOR = "separ";
        private const string ID_ICON = "icon";
        private const string ID_BUTTON = "button";
        private ButtonViewController button;

        public DrawingType ToolType { get; }
        /// <summary>
        /// Read only in OnInitialize, so it must be set before initialization to have any effect.
        /// </summary>
        public bool NeedSeparator { get; set; }

        public event EventHandler Click
        {
            add { this.button.Click += value; }
            remove { this.button.Click -= value; }
        }

        public ButtonViewControllerBehavior Behavior
        {
            get => this.button.Behavior;
            set => this.button.Behavior = value;
        }

        public override object Tag
        {
            get => button.Tag;
            set => button.Tag = value;
        }

        public override string Tooltip
        {
            get => button.Tooltip;
            set => button.Tooltip = value;
        }

        public ToolButtonTemplateViewController(IHtmlBindable bindedObject, DrawingType toolType) 
            : base(bindedObject, TEMPLATE, PARENT_ID)
        {
            ToolType = toolType;
        }
        protected override void OnInitialize()
        {
            if (NeedSeparator)
                BindedObject.InsertTemplate(ID_SEPRATOR,$"{ToolType}:{ID_SEPRATOR}", ParentId, HtmlInsertPosition.BEFORE);

            this.BindedObject.InsertTemplate(TemplateName, $"{ToolType}:{ID_BUTTON}", this.ParentId, HtmlInsertPosition.AFTER);
            // The button binds to the element inserted just above, so the insertion has to come
            // first.
            button = new(BindedObject, $"{ToolType}:{ID_BUTTON}");
            this.BindedObject.UpdateHtml($"{ToolType}:{ID_BUTTON}:{ID_ICON}", HtmlAction.ADD_CLASS, FavoriteDrawingsManager.GetClass(ToolType));
            button.Initialize();
            Visible = true;
        }
        protected override void OnPopulate()
        {
            base.OnPopulate();
            button.Populate();
        }

        public override void Dispose()
        {
            this.button.Dispose();
            this.BindedObject.UpdateHtml($"{ToolType}:{ID_BUTTON}", HtmlAction.REMOVE, string.Empty);
            this.BindedObject.UpdateHtml($"{ToolType}:{ID_SEPRATOR}", HtmlAction.REMOVE, ParentId);

            base.Dispose();
        }

        public override void Localize()
        {
            base.Localize();
            this.Tooltip = loc._(ToolType.GetDescription());
        }
    }
}
