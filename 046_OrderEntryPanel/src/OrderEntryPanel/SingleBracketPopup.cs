/*
 * Popup plugin that edits a single stop-loss/take-profit bracket for an order shown in another
 * view. Populate needs both a "behavior" and a "bindable" parameter and stops early if either is
 * absent, in which case no controller is created. Otherwise it builds a BracketViewController on
 * the popup's browser, binds the other view's properties to it through converters, and then
 * populates and localizes the controller. Dispose undoes the bindings and disposes the controller.
 */
using System.Drawing;
using OrderEntryPanel.Converters;
using OrderEntryPanel.ViewControllers.Brackets.Single;
using OrderEntryPanel.ViewControllers.Brackets.Single.BracketViewController;
using OrderEntryPanel.ViewControllers.Brackets.Single.Behaviors;
using TradingPlatform.BusinessLayer.DataBinding.Mvvm;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Controls.Enums;
using static TradingPlatform.BusinessLayer.DataBinding.BindingExtensions;

namespace OrderEntryPanel
{
    public class SingleBracketPopup : Plugin
    {
        public static PluginInfo GetInfo()
        {
            // The window is a borderless-style popup placed at the cursor and sized to its
            // content. It cannot be resized and does not appear in the taskbar.
            return new PluginInfo
                {
                    Name = "SingleBracketPopup",
                    FolderName = "OrderEntryPanel",
                    TemplateName = "layoutSLTPSettings.html",
                    WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
                    {
                        WindowBehavior = NativeWindowBehavior.Popup,
                        ResizeMode = NativeResizeMode.NoResize,
                        WindowDefaultPositionType = NativeWindowDefaultPositionType.ByCursor,
                        WindowDefaultSizeType = NativeWindowDefaultSizeType.ContentWindowSize,
                        ShowInTaskbar = false,
                    }
                };
        }

        public override Size DefaultSize => new Size(158, 118);

        private BindableView bindableView;
        private BracketViewController bracketController;
        
        public override void Populate(PluginParameters args = null)
        {
            base.Populate(args);

            if (args == null)
                return;

            if (!args.TryGetValue<IBracketBehavior>("behavior", out var behavior))
                return;

            if (!args.TryGetValue<BindableView>("bindable", out bindableView))
                return;

            // The controller is initialized before any binding is made, because each binding
            // pushes a value into it right away through ApplyValue.
            bracketController = new BracketViewController(Window.Browser, "bracket", behavior);
            bracketController.Initialize();

            // The view's bracketMode drives the controller's "show" property through a converter
            // built with BracketsMode.Group.
            bindableView.Bind(bracketController, "show", "bracketMode").WithConvertor(new BracketsModeToBooleanConverter(TradingPlatform.PresentationLayer.Plugins.OrderEntry.BracketsMode.Group))
                        .ApplyValue();

            bindableView.Bind(bracketController, "symbol").ApplyValue();
            bindableView.Bind(bracketController, "account").ApplyValue();

            bindableView.Bind(bracketController, "bracket", behavior.BindTo).WithConvertor(new SlTpHolderCollectionConverter())
                        .WithPredicate(e => e != bracketController || bracketController.Visible)
                        .ApplyValue();
            // These four bindings each take one named value out of additionalParameters, typed as
            // Side or double by the converter.
            bindableView.Bind(bracketController, "side", "additionalParameters").WithConvertor(new OrderSettingsToValueConverter<TradingPlatform.BusinessLayer.Side>("Side"))
                        .ApplyValue();
            bindableView.Bind(bracketController, "quantity", "additionalParameters").WithConvertor(new OrderSettingsToValueConverter<double>("Quantity"))
                        .ApplyValue();
            bindableView.Bind(bracketController, "price", "additionalParameters").WithConvertor(new OrderSettingsToValueConverter<double>("Price"))
                        .ApplyValue();
            bindableView.Bind(bracketController, "triggerPrice", "additionalParameters").WithConvertor(new OrderSettingsToValueConverter<double>("TriggerPrice"))
                        .ApplyValue();

            // Populate and Localize run only after every binding has applied its value, so the
            // controller starts from the bound state.
            bracketController.Populate();

            bracketController.Localize();
        }

        public override void Dispose()
        {
            base.Dispose();
            
            // The null-conditional calls cover the case where Populate returned early and the
            // controller was never created.
            bindableView?.Unbind(bracketController);
            bracketController?.Dispose();
        }
    }
}
