/*
 * Dialog that shows an editable OTP value from an OTPHolder passed in the plugin parameters and
 * returns the result through the holder's callback. Populate fills the text box, title and label.
 * Ok or Enter writes the text into the holder and Cancel sets it to null; both run the callback
 * and close the window.
 */
using System.Drawing;

using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Settings.OTP;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace SymbolListRenamePlugin
{
	public class OTPPlugin : Plugin
	{
		/// <summary>
		/// Fallback label key, used by LocalizeNewNameLabel when no TEXT parameter was given.
		/// </summary>
		private readonly string NEW_NAME = loc.key("New name");


		private TextBoxViewController newNameController;
		private ButtonViewController saveController;
		private ButtonViewController cancelController;
		private OTPHolder otpHolder;
		/// <summary>
		/// Kept so Localize can re-apply the caller's label after a language change.
		/// </summary>
		private string newNameLabel;

		public static PluginInfo GetInfo()
		{
			return new PluginInfo()
			{
				Name = "OTPPlugin",
				Title = loc.key("Enter OTP"),
				WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
				{
					CachingBehavior = CachingBehavior.HideWindow,
					PluginType = PluginType.Dialog,
					WindowBehavior = NativeWindowBehavior.Standard,
					AllowsTransparency = true,
					ResizeMode = NativeResizeMode.NoResize,
					HeaderVisible = true,
					WindowDefaultPositionType = NativeWindowDefaultPositionType.CenterScreen,
					ShowInTaskbar = true,
				}
			};
		}

		public override Size DefaultSize { get { return new Size(255, 169); } }

		public override void Initialize()
		{
			base.Initialize();
			this.newNameController = new TextBoxViewController(this.Window.Browser, "new-name", true);
			this.newNameController.Initialize();
			this.saveController = new ButtonViewController(this.Window.Browser, "save");
			this.saveController.Initialize();
			this.saveController.Click += this.SaveController_Click;
			this.cancelController = new ButtonViewController(this.Window.Browser, "cancel");
			this.cancelController.Initialize();
			this.cancelController.Click += this.CancelController_Click;

			// Keeps the dialog above other windows.
			this.Window.TopMostNative = true;
		}
		public override void Populate(PluginParameters args = null)
		{
			base.Populate(args);
			this.otpHolder = args?.GetParam("PARAMETER") as OTPHolder;
			// Without a holder, the text box, title and label are left as they were, and both
			// buttons only close the window.
			if (this.otpHolder is null)
			{
				return;
			}

			this.newNameController.Text = this.otpHolder.OTPValue;
			// TITLE and TEXT are optional; when TEXT is missing, the label falls back to the New
			// name key.
			this.CustomTitle = args?.GetParam("TITLE") as string;
			this.newNameLabel = args?.GetParam("TEXT") as string;
			this.LocalizeNewNameLabel(newNameLabel);

			this.newNameController.Text = this.otpHolder.OTPValue;
			this.newNameController.Focus();
		}
		public override void Localize()
		{
			base.Localize();
			this.LocalizeNewNameLabel(this.newNameLabel);
			this.saveController.Text = loc._("Ok").ToUpper();
			this.cancelController.Text = loc._("Cancel").ToUpper();
		}

		public void LocalizeNewNameLabel(string label = null)
		{
			// Both branches pass through loc._, so a label supplied by the caller is also looked
			// up for translation.
			this.newNameController.Label = string.IsNullOrEmpty(label) ? loc._(this.NEW_NAME) : loc._(label);
		}
		public override void Dispose()
		{
			base.Dispose();
			this.newNameController?.Dispose();
			this.saveController?.Dispose();
			this.cancelController?.Dispose();
		}

		private void CancelController_Click(object sender, EventArgs e)
		{
			// Cancel closes the window before clearing the value and running the callback, while
			// Save runs the callback first; in both cases the callback sees the final OTPValue.
			this.Window.Close();
			if (this.otpHolder is not null)
				this.otpHolder.OTPValue = null;
			this.otpHolder?.Callback.Invoke();
		}

		private void SaveController_Click(object sender, EventArgs e)
		{
			if (this.otpHolder is not null)
				this.otpHolder.OTPValue = this.newNameController.Text;
			this.otpHolder?.Callback.Invoke();
			this.Window.Close();
		}

		public override void OnKeyDown(NativeKeyEventArgs ev)
		{
			// Enter acts as Ok only while the save button is enabled; the key is marked handled
			// but still passed to the base handler.
			if (ev.Key == NativeKey.Enter && this.saveController is not null && this.saveController.Enabled)
			{
				this.SaveController_Click(this, EventArgs.Empty);
				ev.Handled = true;
			}

			base.OnKeyDown(ev);
		}
	}
}
