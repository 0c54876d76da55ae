/*
 * Shows one symbol list as a row of three buttons inside an HTML template and turns their clicks
 * into events that carry that list. The owner builds it with the list, calls Initialize, and
 * subscribes to the three events. OnInitialize then binds the text, rename and delete buttons to
 * element ids built from ElementId. Dispose releases the buttons after the base has been disposed.
 */
using System;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace InstrumentListManagerPlugin
{
    internal class InstrumentListViewController : TemplateViewController
    {
        public event Action<SymbolList> OnSelectSymbolList;
        public event Action<object, SymbolList> OnDeleteList;
        public event Action<SymbolList> OnRenameList;
        private ButtonViewController clickController;
        private ButtonViewController renameController;
        private ButtonViewController deleteController;
        private SymbolList list;

        /// <summary>
        /// The base gets null as its third argument. The list is kept for the button label and for
        /// every event payload.
        /// </summary>
        public InstrumentListViewController(IHtmlBindable bindedObject, string templateName, SymbolList list) : base(bindedObject, templateName, null)
        {
            this.list = list;
        }

        protected override void OnInitialize()
        {
            base.OnInitialize();

            // Child element ids are ElementId plus a suffix, so an ElementId of "x" binds
            // "x:text", "x:rename" and "x:delete".
            clickController = new ButtonViewController(BindedObject, ElementId + ":text");
            clickController.Text = list.Name;
            clickController.Initialize();
            clickController.Click += ClickController_Click;

            renameController = new ButtonViewController(BindedObject, ElementId + ":rename");
            renameController.Initialize();
            renameController.Click += RenameController_Click;

            deleteController = new ButtonViewController(BindedObject, ElementId + ":delete");
            deleteController.Initialize();
            deleteController.Click += DeleteController_Click;

            // Localize checks each button for null, so a call made before OnInitialize only runs
            // the base part. This call comes after the buttons exist, so both tooltips get set.
            Localize();
        }

        public override void Dispose()
        {
            base.Dispose();

            clickController?.Dispose();
            renameController?.Dispose();
            deleteController?.Dispose();
        }

        private void ClickController_Click(object sender, EventArgs e)
        {
            OnSelectSymbolList?.Invoke(list);
        }

        private void DeleteController_Click(object sender, EventArgs e)
        {
            // Unlike the other two events, this one passes on the clicking sender, which the owner
            // uses to place its confirmation popup.
            OnDeleteList?.Invoke(sender, list);
        }

        private void RenameController_Click(object sender, EventArgs e)
        {
            OnRenameList?.Invoke(list);
        }

        public override void Localize()
        {
            base.Localize();

            if (renameController != null)
                renameController.Tooltip = "Rename";

            if (deleteController != null)
                deleteController.Tooltip = "Delete";

        }
    }
}
