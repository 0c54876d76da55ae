/*
 * Modal window for adding or editing one quote board, built over an HTML template whose element
 * ids the view controllers bind to. Initialize must run before Populate and Localize, since both
 * use the controllers. Populate takes the request and callback from the plugin parameters and
 * fills the controls. Each control's change handler writes straight into the request. Apply hands
 * that same request to the callback and closes; Cancel closes without calling it and leaves
 * changes already written in place.
 */
namespace QuoteBoardPanel
{
    using global::QuoteBoardPanel.Models;
    using Range = global::QuoteBoardPanel.Models.Range;
    using System;
    using System.Collections.Generic;
    using System.Drawing;
    using System.Linq;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

    public sealed class QBoardCellSettingScreen : Plugin
    {

        /// <summary>
        /// These are localization keys; Localize passes them through loc._ to get the shown text.
        /// </summary>
        private readonly string addWindowTitle = loc.key("Add quote panel");
        private readonly string updateWindowTitle = loc.key("Update quote panel");
        private readonly string addButtonText = loc.key("Add");
        private readonly string updateButtonText = loc.key("Update");

        private Request model;
        private SymbolLookupViewController symbolController;
        private ColorPickerViewController colorPickerController;
        private DropDownViewController periodController;
        private DropDownViewController styleController;
        private ButtonViewController applyController;
        private ButtonViewController cancelController;
        /// <summary>
        /// Set from the CALLBACK parameter; when null, Apply only closes the window.
        /// </summary>
        private Action<Request> callBack;

        public static PluginInfo GetInfo()
        {
            return new PluginInfo
            {
                Name = "QBoardCellSettingScreen",
                Title = "Add quote panel",
                TemplateName = "addQuoteCellLayout.html",
                FolderName = "QuoteBoardPanel",
                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
                {
                    WindowBehavior = NativeWindowBehavior.Modal,
                    WindowDefaultSizeType = NativeWindowDefaultSizeType.Explicit,
                    WindowDefaultPositionType = NativeWindowDefaultPositionType.Center,
                    HeaderVisible = true
                }
            };
        }

        public override void Initialize()
        {
            base.Initialize();

            symbolController = new SymbolLookupViewController(Window.Browser, "symbol_lookup");
            symbolController.Initialize();
            symbolController.ValueChanged += SymbolController_ValueChanged;

            colorPickerController = new ColorPickerViewController(Window.Browser, "color");
            colorPickerController.Initialize();
            colorPickerController.ValueChanged += ColorPickerController_ValueChanged;

            periodController = new DropDownViewController(Window.Browser, "range");
            periodController.Initialize();
            periodController.ValueChanged += PeriodController_ValueChanged;
            // Each entry carries the Range object itself as its value, which
            // PeriodController_ValueChanged casts back; bar styles work the same way with BarItem.
            periodController.Items = ConvertToComboBoxItems<Range, Period>(Range.GetAllowedRanges()).ToList();

            styleController = new DropDownViewController(Window.Browser, "bar_style");
            styleController.Initialize();
            styleController.ValueChanged += StyleController_ValueChanged;
            styleController.Items = ConvertToComboBoxItems<BarItem, BarStyle>(BarItem.GetAllowedChartItems()).ToList();

            applyController = new ButtonViewController(Window.Browser, "apply");
            applyController.Initialize();
            applyController.Click += ApplyController_Click;

            cancelController = new ButtonViewController(Window.Browser, "cancel");
            cancelController.Initialize();
            cancelController.Click += CancelController_Click;
        }

        private void CancelController_Click(object sender, EventArgs e)
        {
            Window.Close();
        }

        /// <summary>
        /// The request is passed on as edited; this handler makes no check, so keeping Apply
        /// disabled without a symbol relies on SymbolController_ValueChanged.
        /// </summary>
        private void ApplyController_Click(object sender, EventArgs e)
        {
            callBack?.Invoke(model);
            Window.Close();
        }


        private void StyleController_ValueChanged(ViewController viewController)
        {
            model.Style = (BarItem)styleController.SelectedItem.Value;
        }

        private void PeriodController_ValueChanged(ViewController viewController)
        {
            model.Range = (Range)periodController.SelectedItem.Value;
        }

        private void ColorPickerController_ValueChanged(ViewController viewController)
        {
            model.TextColor = colorPickerController.Color;

        }

        private void SymbolController_ValueChanged(ViewController viewController)
        {
            model.Symbol = symbolController.SelectedSymbol;
            // Apply is enabled only while a symbol is chosen.
            applyController.Enabled = model.Symbol != null;
        }

        public override Size DefaultSize => new Size(341, 341);

        public override void Populate(PluginParameters args = null)
        {
            base.Populate(args);

            callBack = args.GetParam("CALLBACK") as Action<Request>;
            // Without a Request parameter, a new create request with a fresh Guid is used, which
            // selects the Add title and button text.
            model = args.GetParam("Request") as Request ?? new Request(Guid.NewGuid(), QRequestType.Create);
            applyController.Text = GetApplyControllerText(model.Type);
            CustomTitle = GetWindowTitle(model.Type);

            symbolController.SelectedSymbol = model.Symbol;

            periodController.SetValue(model.Range);

            styleController.SetValue(model.Style);

            colorPickerController.Color = model.TextColor;
        }

        private string GetApplyControllerText(QRequestType type)
        {
            return type == QRequestType.Create
     ? addButtonText
     : updateButtonText;
        }

        private string GetWindowTitle(QRequestType type)
        {
            return type == QRequestType.Create
                   ? addWindowTitle
                   : updateWindowTitle;
        }

        /// <summary>
        /// Lazy sequence: each item becomes a ComboItem showing its Name and carrying the item as
        /// its value; callers materialize it with ToList.
        /// </summary>
        private IEnumerable<ComboItem> ConvertToComboBoxItems<TItem, TValue>(IEnumerable<TItem> list)
            where TItem : IDropDownItem<TValue>
        {
            foreach (TItem item in list)
            {
                yield return new ComboItem(item.Name, item);
            }
        }

        public override void Localize()
        {
            base.Localize();

            // Reads model, so this works only after Populate has set it.
            CustomTitle = loc._(GetWindowTitle(model.Type));

            symbolController.Localize();
            periodController.Localize(PluginInfo.FolderName);
            styleController.Localize(PluginInfo.FolderName);
            applyController.Text = loc._(GetApplyControllerText(model.Type));
            cancelController.Text = loc._("Cancel");

            // Labels have no controller, so they are written into the template by element id.
            Window.Browser.UpdateHtml("symbol_lookup:label", HtmlAction.Label, loc._("Symbol"));
            Window.Browser.UpdateHtml("range:label", HtmlAction.Label, loc._("Period"));
            Window.Browser.UpdateHtml("style:label", HtmlAction.Label, loc._("Style"));
            Window.Browser.UpdateHtml("color:label", HtmlAction.Label, loc._("Title color"));
        }
    }
}
