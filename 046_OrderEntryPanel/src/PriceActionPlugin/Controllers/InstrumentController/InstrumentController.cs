/*
 * Row view for one instrument in an HTML list: it shows the symbol's type badge, its name and
 * connection/exchange text, and raises events when the row is hovered or asks to be removed. The
 * constructor creates child controls whose element ids are prefixed with the row's ElementId.
 * OnInitialize fills them, OnPopulate pushes them to the page, and SubscribeEvents wires the
 * remove button and the mouse enter/leave handlers on the row element. Remove clears the row's
 * HTML, notifies listeners and disposes the controls.
 */
using System;

using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding.Mvvm;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;


namespace PriceActionPlugin.Controllers.InstrumentController
{
    internal class InstrumentController : TemplateViewController
    {
        LabelViewController IconLabel;
        LabelViewController Label;
        LabelViewController DescriptionLabel;
        ButtonViewController removeButton;

        public Symbol instrument { get; private set; }
        /// <summary>
        /// Each event starts with an empty handler, so Invoke is never called on null, even with no
        /// subscribers.
        /// </summary>
        public event Action<InstrumentController> OnRemoveRequested = new Action<InstrumentController>(a => { });
        public event Action<InstrumentController> OnMouseEnter = new Action<InstrumentController>(a => { });
        public event Action<InstrumentController> OnMouseLeave = new Action<InstrumentController>(a => { });

        /// <summary>
        /// The base binds the "instrument" template inside "instrumentsContainer"; each child id is
        /// ElementId plus a suffix, so each row addresses only its own elements.
        /// </summary>
        public InstrumentController(IHtmlBindable bindedObject, Symbol instrument)
            : base(bindedObject, "instrument", "instrumentsContainer")
        {
            IconLabel = new LabelViewController(BindedObject, ElementId + ":iconLabel");
            Label = new LabelViewController(BindedObject, ElementId + ":label");
            DescriptionLabel = new LabelViewController(BindedObject, ElementId + ":Description");
            removeButton = new ButtonViewController(BindedObject, ElementId + ":remove");
            
            this.instrument = instrument;
        }

        public void Remove()
        {
            // Mouse-leave is raised first so listeners drop any hover state for this row before
            // its element disappears.
            OnMouseLeave.Invoke(this);
            // Replacing the outer HTML with an empty string deletes the row element from the page.
            BindedObject.UpdateHtml(ElementId, HtmlAction.SetOuterHtml, string.Empty);
            OnRemoveRequested.Invoke(this);
            // Disposing last unhooks NewLast and the child controls after listeners have handled
            // the removal.
            Dispose();
        }

        protected override void OnInitialize()
        {
            base.OnInitialize();

            IconLabel.Initialize();

            PopulateIconlabel();

            Label.Initialize();
            Label.Text = instrument.Name;
            DescriptionLabel.Initialize();
            // Looks up the symbol's connection by its id; the text uses the first exchange, so the
            // connection must have at least one.
            Connection connection = Core.Instance.Connections[instrument.ConnectionId];
            DescriptionLabel.Text = connection.Name + " / " + connection.BusinessObjects.Exchanges[0].ExchangeName;

            removeButton.Initialize();
            instrument.NewLast += Instrument_NewLast;
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();

            IconLabel.Populate();
            Label.Populate();
            DescriptionLabel.Populate();
            removeButton.Populate();
        }

        protected override void SubscribeEvents()
        {
            base.SubscribeEvents();

            removeButton.Click += new EventHandler(RemoveButton_Click);
            BindedObject.AddEventHandler(ElementId, "onmouseenter", MouseEnter, true, "value");
            BindedObject.AddEventHandler(ElementId, "onmouseleave", MouseLeave, true, "value");
        }

        protected override void UnsubscribeEvents()
        {
            base.UnsubscribeEvents();

            // A new EventHandler for the same method and target is equal to the one added, so this
            // removes it.
            removeButton.Click -= new EventHandler(RemoveButton_Click);
        }

        protected override void UpdateEnability()
        {
            base.UpdateEnability();

            removeButton.Enabled = Enabled;
        }

        public override void Dispose()
        {
            instrument.NewLast -= Instrument_NewLast;
            IconLabel.Dispose();
            Label.Dispose();
            DescriptionLabel.Dispose();
            removeButton.Dispose();

            base.Dispose();
        }

        private void Instrument_NewLast(Symbol symbol, Last last)
        {
        }

        private void PopulateIconlabel()
        {
            // The classes are swapped both ways so the badge carries exactly one of "fx" or "cfd";
            // every non-CFD symbol type is shown as fx.
            if(instrument.SymbolType == SymbolType.CFD)
            {
                IconLabel.RemoveClass("fx");
                IconLabel.AddClass("cfd");
                IconLabel.Text = "CFD";
            }
            else
            {
                IconLabel.AddClass("fx");
                IconLabel.RemoveClass("cfd");
                IconLabel.Text = "fx";
            }
        }

        private void RemoveButton_Click(object sender, EventArgs e)
        {
            Remove();
        }

        private void MouseEnter(string elementId, object args)
        {
            OnMouseEnter.Invoke(this);
        }

        private void MouseLeave(string elementId, object args)
        {
            OnMouseLeave.Invoke(this);
        }       
    }
}
