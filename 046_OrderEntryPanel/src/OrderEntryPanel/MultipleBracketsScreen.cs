/*
 * Shows a dialog for editing stop-loss and take-profit bracket groups and returns both results to
 * the caller. Initialize builds the two group controllers and the apply and cancel buttons over
 * the window's browser, so it must run before Populate. Populate stores the caller's callback and
 * fills each group from its container, or with defaults when there is none. Apply passes both
 * group results to the callback and closes the window, and it is enabled only while both groups
 * report valid.
 */
using System;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using context = TradingPlatform.PresentationLayer.Plugins.PluginClosingContext;
using Size = System.Drawing.Size;
using OrderEntryPanel.ViewControllers.Brackets.Multiple;

namespace OrderEntryPanel
{
    public class MultipleBracketsScreen : Plugin
    {
        /// <summary>
        /// CSS class toggled on the panel body to hide the checkboxes inside the groups.
        /// </summary>
        private const string CLASS_NO_CHECKBOXES = "noInnerCheckboxes";

        private ButtonViewController saveButtonViewController;
        private ButtonViewController cancelButtonViewController;

        private BracketsGroupViewController slGroup;
        private BracketsGroupViewController tpGroup;

        /// <summary>
        /// Receives the stop-loss and take-profit results when Apply is clicked. It is set only
        /// when "CALLBACK" holds a delegate of exactly this type.
        /// </summary>
        private Action<BracketsContainer, BracketsContainer> callback;

        public static PluginInfo GetInfo()
        {
            return new PluginInfo()
            {
                Name = nameof(MultipleBracketsScreen),
                FolderName = nameof(OrderEntryPanel),
                Title = loc.key("Brackets setup"),
                TemplateName = "layoutMultipleSLTPScreen.html",
                AllowSettings = false,
                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
                {
                    CachingBehavior = CachingBehavior.Never,
                    WindowDefaultPositionType = NativeWindowDefaultPositionType.CenterScreen,
                    HeaderVisible = true
                }
            };
        }

        public override Size DefaultSize { get => new Size(249, 423); }

        public override void Initialize()
        {
            base.Initialize();

            // Both groups subscribe to the same validity handler, so the Apply button is
            // re-evaluated whenever either group changes.
            this.slGroup = new BracketsGroupViewController(Window.Browser, CloseOrderType.StopLoss, "Stop loss", "sl_group");
            this.slGroup.Initialize();
            this.slGroup.IsValidChanged += this.GroupOnIsValidChanged;

            this.tpGroup = new BracketsGroupViewController(Window.Browser, CloseOrderType.TakeProfit, "Take profit", "tp_group");
            this.tpGroup.Initialize();
            this.tpGroup.IsValidChanged += this.GroupOnIsValidChanged;

            this.saveButtonViewController = new ButtonViewController(this.Window.Browser, "apply");
            this.saveButtonViewController.Initialize();
            this.saveButtonViewController.Click += this.SaveButtonViewControllerClick;

            this.cancelButtonViewController = new ButtonViewController(this.Window.Browser, "cancel");
            this.cancelButtonViewController.Initialize();
            this.cancelButtonViewController.Click += this.CancelButtonViewController_Click;
        }

        public override void Populate(PluginParameters args = null)
        {
            base.Populate(args);

            // The flag is a constant false, so the ternary picks AddClass and the no-checkboxes
            // class is added on each populate whenever a browser exists.
            bool multipleBracketsEnabled = false;

            if (this.Window?.Browser != null)
            {
                this.Window.Browser.UpdateHtml("panelBody", multipleBracketsEnabled ? HtmlAction.RemoveClass : HtmlAction.AddClass, CLASS_NO_CHECKBOXES);
            }

            // Null arguments return before the groups and buttons are populated, which leaves any
            // earlier callback in place.
            if (args == null)
            {
                return;
            }

            if (args.GetParam("CALLBACK") is Action<BracketsContainer, BracketsContainer> callback)
            {
                this.callback = callback;
            }

            // A missing symbol or quantity falls back to null and 0 before being passed to the
            // groups.
            Symbol symbol = args.GetValue("Symbol", default(Symbol));
            double quantity = args.GetValue("Quantity", default(double));

            // Without a container under "SL", the group is populated through its parameterless
            // overload.
            if (args.GetParam("SL") is BracketsContainer slContainer)
            {
                this.slGroup.Populate(slContainer, symbol, quantity);
            }
            else
            {
                this.slGroup.Populate();
            }

            if (args.GetParam("TP") is BracketsContainer tpContainer)
            {
                this.tpGroup.Populate(tpContainer, symbol, quantity);
            }
            else
            {
                this.tpGroup.Populate();
            }

            this.saveButtonViewController.Populate();
            this.cancelButtonViewController.Populate();

            // Apply is recomputed once after populating, because populating may not raise
            // IsValidChanged.
            this.GroupOnIsValidChanged();
        }

        private void SaveButtonViewControllerClick(object sender, EventArgs e)
        {
            // The window closes even when no callback was supplied.
            this.callback?.Invoke(this.slGroup.Result, this.tpGroup.Result);

            this.Window.Close(context.CloseWindow);
        }

        private void CancelButtonViewController_Click(object sender, EventArgs e)
        {
            this.Window.Close(context.CloseWindow);
        }

        private void GroupOnIsValidChanged()
        {
            // The "== true" checks count a group that is not yet created as invalid, which keeps
            // Apply disabled.
            this.saveButtonViewController.Enabled = this.slGroup?.IsValid == true && this.tpGroup?.IsValid == true;
        }
    }
}
