/*
 * Shows a small window that asks for a whole-number breakeven offset from 0 to 100000 and passes
 * it to a callback supplied by the caller. Initialize creates the numeric field and the OK and
 * Cancel buttons. Populate takes an Action<int> from the "CALLBACK" parameter, resets the value to
 * zero and focuses the field. OK, or Enter, invokes the callback and closes the window, while
 * Cancel closes it without calling back.
 */
using System;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace BreakevenParametersPlugin
{
    public sealed class BreakevenParametersPlugin : Plugin
    {
        private NumericViewController offsetController;
        private ButtonViewController okController;
        private ButtonViewController cancelController;
        private Action<int> callback;

        public static PluginInfo GetInfo()
        {
            return new PluginInfo()
            {
                Name = nameof(BreakevenParametersPlugin),
                Title = loc.key("Breakeven parameters"),
                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
                {
                    CachingBehavior = CachingBehavior.CacheObjects,
                    PluginType = PluginType.Window,
                    WindowBehavior = NativeWindowBehavior.MiddleWindow,
                    AllowsTransparency = true,
                    ResizeMode = NativeResizeMode.NoResize,
                    HeaderVisible = true,
                    ShowInTaskbar = true,
                    WindowDefaultPositionType = NativeWindowDefaultPositionType.RightBelowParent
                }
            };
        }

        public override Size DefaultSize => new Size(255, 169);

        public override void Initialize()
        {
            base.Initialize();
            this.offsetController = new NumericViewController(this.Window.Browser, "offset");
            this.offsetController.Initialize();
            this.offsetController.Minimum = decimal.Zero;
            this.offsetController.Maximum = (decimal)100000;
            this.offsetController.DecimalPlaces = 0;
            this.offsetController.Increment = 1M;
            this.okController = new ButtonViewController(this.Window.Browser, "ok");
            this.okController.Initialize();
            this.okController.Click += this.OkController_Click;
            this.cancelController = new ButtonViewController(this.Window.Browser, "cancel");
            this.cancelController.Initialize();
            this.cancelController.Click += this.CancelController_Click;
        }

        public override void Populate(PluginParameters args = null)
        {
            base.Populate(args);
            // When args is missing or CALLBACK is not an Action<int>, the method returns early, so
            // the previous callback and value stay in place.
            if (!(args?.GetParam("CALLBACK") is Action<int> callback))
            {
                return;
            }
            this.callback = callback;
            this.offsetController.Value = decimal.Zero;
            this.offsetController.Focus();
        }

        public override void Localize()
        {
            base.Localize();
            this.okController.Text = loc._("Ok").ToUpper();
            this.cancelController.Text = loc._("Cancel").ToUpper();
        }

        public override void Dispose()
        {
            base.Dispose();
            // The null-conditional calls cover the case where Initialize never created the
            // controllers.
            this.offsetController?.Dispose();
            this.okController?.Dispose();
            this.cancelController?.Dispose();
        }

        private void CancelController_Click(object sender, EventArgs e) => this.Window.Close(PluginClosingContext.Cancel);

        private void OkController_Click(object sender, EventArgs e)
        {
            // The cast drops any fraction, though DecimalPlaces is 0, so the value is already
            // whole. The window then closes with the Cancel context, so the callback is the only
            // way the value reaches the caller.
            this.callback?.Invoke((int)this.offsetController.Value);
            this.Window.Close(PluginClosingContext.Cancel);
        }

        public override void OnKeyDown(NativeKeyEventArgs ev)
        {
            // Enter acts as OK only when the OK button exists and is enabled; the key is marked
            // handled but still passed to the base handler.
            if (ev.Key == NativeKey.Enter && (this.okController?.Enabled ?? false))
            {
                this.OkController_Click(this, EventArgs.Empty);
                ev.Handled = true;
            }
            base.OnKeyDown(ev);
        }
    }
}
