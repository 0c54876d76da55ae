/*
 * Row view for one configured pattern in the patterns list: it shows the pattern's type
 * description and a summary of period and probability target, with settings and remove buttons.
 * Child controls are addressed by ids prefixed with the row's ElementId. OnInitialize sets them
 * up, and OnPopulate pushes them to the page and then writes the label texts. The settings button
 * and a double-click on the row both raise OnSettingsRequested with a rectangle. The remove button
 * raises OnRemoveRequested, then deletes the row and disposes it.
 */
using System;
using System.Drawing;

using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding.Mvvm;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;


namespace PriceActionPlugin.Controllers.PatternViewControler
{
    public class PatternViewController : TemplateViewController
    {
        LabelViewController label;
        LabelViewController description;
        ButtonViewController settignsButton;
        ButtonViewController removeButton;

        /// <summary>
        /// Empty default handlers let these events be invoked with no subscribers; the Rectangle
        /// argument carries the bounds of the element that asked for settings.
        /// </summary>
        public event Action<PatternViewController> OnRemoveRequested = new Action<PatternViewController>(a => { });
        public event Action<PatternViewController, Rectangle> OnSettingsRequested = new Action<PatternViewController, Rectangle>((a, b) => { });
        public AbstractPattern pattern { get; private set; }

        public PatternViewController(IHtmlBindable bindedObject, AbstractPattern pattern) 
            : base(bindedObject, "pattern", "patternsContainer") 
        {
            label = new LabelViewController(BindedObject, ElementId + ":label");
            description = new LabelViewController(BindedObject, ElementId + ":description");
            settignsButton = new ButtonViewController(BindedObject, ElementId + ":settings");
            removeButton = new ButtonViewController(BindedObject, ElementId + ":remove");

            this.pattern = pattern;
        }

        protected override void OnInitialize()
        {
            base.OnInitialize();

            label.Initialize();
            description.Initialize();
            settignsButton.Initialize();
            removeButton.Initialize();
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();

            label.Populate();
            description.Populate();
            settignsButton.Populate();
            removeButton.Populate();

            // Texts are set after the children are populated; period 14 and target 70 give "14,
            // 70" when both print as plain numbers.
            label.Text = pattern.PatternType.GetDescription();
            description.Text = pattern.period.ToString()+ ", " +  pattern.ProbabilityTarget.ToString();
        }

        protected override void SubscribeEvents()
        {
            base.SubscribeEvents();

            settignsButton.Click += new EventHandler(SettignsButton_Click);
            removeButton.Click += new EventHandler(RemoveButton_Click);
            // Double-click is registered on the whole row element and removed again in
            // UnsubscribeEvents.
            BindedObject.AddEventHandler(ElementId, "ondblclick", OnDoubleClick, true, "value");
        }

        protected override void UnsubscribeEvents()
        {
            base.UnsubscribeEvents();

            settignsButton.Click -= new EventHandler(SettignsButton_Click);
            removeButton.Click -= new EventHandler(RemoveButton_Click);

            BindedObject.RemoveEventHandler(ElementId, "ondblclick", OnDoubleClick);
        }
      
        protected override void UpdateEnability()
        {
            base.UpdateEnability();

            settignsButton.Enabled = Enabled;
            removeButton.Enabled = Enabled;
        }       

        public override void Dispose()
        {
            base.Dispose();

            label.Dispose();
            description.Dispose();
            settignsButton.Dispose();
            removeButton.Dispose();
        }

        private void RemoveButton_Click(object sender, EventArgs e)
        {
            // Listeners are told first, while the pattern and element still exist; after that the
            // row's HTML is erased and the controller is disposed.
            OnRemoveRequested.Invoke(this);
            BindedObject.UpdateHtml(ElementId, HtmlAction.SetOuterHtml, string.Empty);
            Dispose();
        }

        private void SettignsButton_Click(object sender, EventArgs e)
        {
            // sender is the settings button's controller, so the button's own bounds are passed.
            OnSettingsRequested.Invoke(this, ((ViewController)sender).Bounds);
        }

        private void OnDoubleClick(string elementId, object args)
        {
            // Rectangle is a struct, so moving X left by 14 leaves the label's bounds untouched; a
            // label at X = 120 yields X = 106, with Y, width and height unchanged.
            Rectangle rectangle = label.Bounds;
            rectangle.X -= 14;
            OnSettingsRequested.Invoke(this, rectangle);
        }
    }
}
