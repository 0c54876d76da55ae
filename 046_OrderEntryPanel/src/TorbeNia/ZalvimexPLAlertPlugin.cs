/*
 * Hosts a window that lists P&L alert entries, one ZalvimexPLAlertMessageItemViewController for
 * each ZalvimexPLAlertMessageItem passed to Populate. Each entry removes and disposes itself
 * through OnClose, and the window closes once the last one is gone. Hiding the window cancels
 * every remaining entry. UpdateSettings passes the pnlAlerts and timeInTrade setting containers to
 * ZalvimexPLAlertManager.
 */
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.BusinessLayer.Utils.Sounds;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace TorbeNia
{
	public class ZalvimexPLAlertPlugin : Plugin
	{
		/// <summary>
		/// Entries currently shown; created in Initialize and recreated in PopulateNewMessage if
		/// null.
		/// </summary>
		private List<ZalvimexPLAlertMessageItemViewController> messageControllers;

		public static PluginInfo GetInfo()
		{
			// The host reads this at plugin loading: the alert manager starts watching the positions then.
			ZalvimexPLAlertManager.Instance.Initialize();

			return new PluginInfo()
			{
				Name = "ZalvimexPLAlertPlugin",
				Title = loc.key("TorbeNia"),
				WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
				{
					WindowBehavior = NativeWindowBehavior.Standard,
					CachingBehavior = CachingBehavior.HideWindow,
					WindowDefaultPositionType = NativeWindowDefaultPositionType.CenterScreen,
					ShowInTaskbar = false,
					HeaderVisible = true,
					Topmost = true,
					CloseButtonOffsetX = 12,
				},
			};
		}
		public override Size DefaultSize
		{
			get
			{
				return new Size(500, 390);
			}
		}

		public override void Initialize()
		{
			base.Initialize();
			this.Window.VisibleChangedNative += this.Window_VisibleChangedNative;
			this.messageControllers = new List<ZalvimexPLAlertMessageItemViewController>();
		}
		public override void Populate(PluginParameters args = null)
		{
			base.Populate(args);
			// Items arrive as an array under the "ZalvimexPLAlertMessageItem" parameter; if it is
			// missing, nothing is added and no sound plays.
			ZalvimexPLAlertMessageItem[] messageItems = args?.GetParam("ZalvimexPLAlertMessageItem") as ZalvimexPLAlertMessageItem[];
			if (messageItems is not null)
			{
				// One sound plays per Populate call, however many items it carries, and it plays
				// even for an empty array.
				Application.Instance.SendCommand(new ApplicationCommandPlaySound { SoundName = Sound.DefaultAlert });
				foreach (ZalvimexPLAlertMessageItem item in messageItems)
				{
					this.PopulateNewMessage(item);
				}
			}
		}

		public override void Dispose()
		{
			base.Dispose();
			if (this.Window is not null)
			{
				this.Window.VisibleChangedNative -= this.Window_VisibleChangedNative;
			}

			// Entries disposed here are not cancelled, unlike when the window is hidden.
			foreach (ZalvimexPLAlertMessageItemViewController controller in this.messageControllers)
			{
				this.DisposeMessageController(controller);
			}
			this.messageControllers.Clear();
		}

		public override void UpdateSettings()
		{
			// Auto-update is switched off before the containers are assigned. A setting that is
			// missing or of the wrong type leaves the manager's current container in place.
			ZalvimexPLAlertManager.Instance.AllowAutoUpdate = false;
			if (Application.Instance.Settings.GetSettingValue("pnlAlerts") is PnlAlertsContainer container)
			{
				ZalvimexPLAlertManager.Instance.AlertsContainer = container;
			}
			if (Application.Instance.Settings.GetSettingValue("timeInTrade") is TimeInTradeContainer timeContainer)
			{
				ZalvimexPLAlertManager.Instance.TimeInTradeContainer = timeContainer;
			}
		}

		private void PopulateNewMessage(ZalvimexPLAlertMessageItem messageItem)
		{
			// Entries are placed under the messageContainer element. Each one is subscribed,
			// initialized, populated and then localized so its button captions are set.
			ZalvimexPLAlertMessageItemViewController newMessageController = new ZalvimexPLAlertMessageItemViewController(this.Window.Browser, messageItem, "messageContainer");
			newMessageController.OnClose += this.MessageItemViewController_OnClose;
			(newMessageController as ViewController)?.Initialize();
			(newMessageController as ViewController)?.Populate();
			newMessageController.Localize();
			if (this.messageControllers is null)
			{
				this.messageControllers = new List<ZalvimexPLAlertMessageItemViewController>();
			}
			this.messageControllers.Add(newMessageController);
		}

		private void DisposeMessageController(ZalvimexPLAlertMessageItemViewController controller)
		{
			if (controller is null)
			{
				return;
			}
			controller.OnClose -= this.MessageItemViewController_OnClose;
			controller.Dispose();
		}
		private void MessageItemViewController_OnClose(ZalvimexPLAlertMessageItemViewController controller)
		{
			// The entry is removed from the list first, which keeps the count check below
			// accurate.
			this.messageControllers.Remove(controller);
			this.DisposeMessageController(controller);
			if (this.messageControllers.Count == 0) 
			{
				// The window closes only after its last entry has been closed; for example, three
				// items need three clicks.
				this.Window.Invoke(() =>
				{
					this.Window.Close();
				});
			}
		}
		private void Window_VisibleChangedNative(INativeWindow obj)
		{
			if (!obj.IsVisibleNative)
			{
				// Each remaining entry gets its cancel handler as if Cancel were pressed, but
				// OnClose is not raised. The list is not changed inside the loop and is cleared
				// after it.
				if (this.messageControllers?.Count > 0)
				{
					foreach(ZalvimexPLAlertMessageItemViewController controller in this.messageControllers)
					{
						controller.MessageItem.OnCancelHandler?.Invoke();
						this.DisposeMessageController(controller);
					}
					this.messageControllers.Clear();
				}
			}
		}
	}
}
