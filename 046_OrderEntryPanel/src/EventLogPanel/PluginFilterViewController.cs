/*
 * Wires three child controls of one bound HTML view (a show-filter button, a cancel button and a
 * search text box) and turns their events into two outward events for the owning panel. The
 * constructor creates the children and hooks their handlers. OnInitialize and OnPopulate run the
 * base phase first and then the same phase on each child. Text edits are passed on as the current
 * search string. Clearing passes null, and Dispose removes the handlers.
 */
using System;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace EventLogPanel
{
    public class PluginFilterViewController: ViewController
    {
        private TextBoxViewController FilterInputController { get; set; }
        private ButtonViewController CancelFilterButtonController { get; set; }
        private ButtonViewController ShowFilterButtonController { get; set; }
        
        public event Action ToggleFilterRequested;
        public event Action<string> SearchRequestChanged;
        
        /// <summary>
        /// Every child is bound to the same object as this controller and is located by its own
        /// fixed element id.
        /// </summary>
        public PluginFilterViewController(IHtmlBindable bindedObject, string elementId) : base(bindedObject, elementId)
        {
            ShowFilterButtonController = new ButtonViewController(base.BindedObject, "show_footer");
            CancelFilterButtonController = new ButtonViewController(base.BindedObject, "cancel_filter_search");
            FilterInputController = new TextBoxViewController(base.BindedObject, "filter_search_text", true);
            
            ShowFilterButtonController.Click += ShowFilterButtonControllerOnClick;
            CancelFilterButtonController.Click += CancelFilterButtonControllerOnClick;
            FilterInputController.ValueChanged += FilterInputControllerOnValueChanged;
        }

        protected override void OnInitialize()
        {
            base.OnInitialize();
            
            ShowFilterButtonController.Initialize();
            CancelFilterButtonController.Initialize();
            FilterInputController.Initialize();
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();
            
            ShowFilterButtonController.Populate();
            CancelFilterButtonController.Populate();
            FilterInputController.Populate();
        }

        private void FilterInputControllerOnValueChanged(ViewController viewController)
        {
            SearchRequestChanged?.Invoke(FilterInputController.Text);
        }
        
        public void ClearSearchField()
        {
            FilterInputController.Text = string.Empty;
            // Listeners receive null, not the empty text, as the signal that the search was
            // cleared.
            SearchRequestChanged?.Invoke(null);
        }

        private void CancelFilterButtonControllerOnClick(object sender, EventArgs eventArgs)
        {            
            ClearSearchField();
        }

        private void ShowFilterButtonControllerOnClick(object sender, System.EventArgs eventArgs)
        {
            // Listeners handle the toggle first, and then focus moves into the search box.
            ToggleFilterRequested?.Invoke();
            FilterInputController.Focus();
        }

        /// <summary>
        /// The base is disposed before the child handlers are detached, so after this point no
        /// child event reaches this controller.
        /// </summary>
        public override void Dispose()
        {
            base.Dispose();
            
            ShowFilterButtonController.Click -= ShowFilterButtonControllerOnClick;
            CancelFilterButtonController.Click -= CancelFilterButtonControllerOnClick;
            FilterInputController.ValueChanged -= FilterInputControllerOnValueChanged;
        }
    }
}
