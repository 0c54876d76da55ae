/*
 * Shows incoming deal tickets as stacked popups in a borderless screen window and hides them after
 * a delay. Initialize subscribes to DealTicketReceived. That handler filters each ticket through
 * the notification settings and its matching category, builds a NotificationPopupViewController,
 * and sizes and shows the window. OnAsyncTimer advances shownTime while the window is visible and
 * the pointer is outside the body, and closes the window once the configured delay passes or the
 * notification center is open. Closing the window, by timer or by the clear-all button, fires
 * Window_VisibleChangedNative, which disposes every popup and empties the container.
 */
extern alias Host;
using System;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

namespace NotificationCenterPlugin
{
	public sealed class NotificationPopupPlugin : Plugin
	{
		/// <summary>
		/// Id of the HTML body element that carries the mouse enter and leave handlers and the
		/// "bottom" position class.
		/// </summary>
		private const string HTML_ID_DT_BODY = "dt_body";

		private TradingPlatform.PresentationLayer.Plugins.ViewControllers.ButtonViewController hideAllButtonViewController;
		private System.Collections.Generic.List<TradingPlatform.PresentationLayer.Plugins.ViewControllers.ViewController> notificationControllers;
		/// <summary>
		/// Milliseconds the window has stayed visible without the pointer over it; a new popup, a
		/// removed popup and a mouse enter each set it back to 0.
		/// </summary>
		private int shownTime;
		private bool mouseIn;

		public static PluginInfo GetInfo()
		{
			PluginInfo pluginInfo = new PluginInfo()
			{
				Name = "NotificationPopupPlugin",
				FolderName = "NotificationCenterPlugin",
				TemplateName = "layoutNotificationPopupPlugin.html",
				WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
				{
					CachingBehavior = CachingBehavior.Always,
					WindowBehavior = NativeWindowBehavior.NotAffectedByDefaultButton,
					WindowDefaultPositionType = NativeWindowDefaultPositionType.Relative,
					ShowInTaskbar = false,
					HeaderVisible = false
				}
			};

			return pluginInfo;
		}

		public override System.Drawing.Size DefaultSize => new System.Drawing.Size(240, 79);

		public override void Initialize()
		{
			base.Initialize();
			
			Core.Instance.DealTicketReceived += Instance_DealTicketReceived;
			this.Window.VisibleChangedNative += this.Window_VisibleChangedNative;
			notificationControllers = new System.Collections.Generic.List<TradingPlatform.PresentationLayer.Plugins.ViewControllers.ViewController>();
			
			hideAllButtonViewController = new TradingPlatform.PresentationLayer.Plugins.ViewControllers.ButtonViewController(this.Window.Browser, "clearAll");
			hideAllButtonViewController.Initialize();
			hideAllButtonViewController.Click += this.HideAllButtonViewController_Click;

			this.Window.Browser.AddEventHandler(HTML_ID_DT_BODY, "onmouseenter", this.OnMouseEnter, true, "value");
			this.Window.Browser.AddEventHandler(HTML_ID_DT_BODY, "onmouseleave", this.OnMouseLeave, true, "value");
		}

		public override void Dispose()
		{
			Core.Instance.DealTicketReceived -= Instance_DealTicketReceived;
			this.Window.VisibleChangedNative -= this.Window_VisibleChangedNative;

			if (this.hideAllButtonViewController != null)
			{
				this.hideAllButtonViewController.Click -= this.HideAllButtonViewController_Click;
				this.hideAllButtonViewController.Dispose();
			}

			this.ClearControllers();

			this.Window.Browser.RemoveEventHandler(HTML_ID_DT_BODY, "onmouseenter", this.OnMouseEnter);
			this.Window.Browser.RemoveEventHandler(HTML_ID_DT_BODY, "onmouseleave", this.OnMouseLeave);

			base.Dispose();
		}

		public override void Populate(PluginParameters args = null)
		{
			base.Populate(args);
			// The button is populated on every Populate call, and the window is hidden when the
			// popup list is empty so it does not show with nothing in it.
			this.hideAllButtonViewController.Populate();
			if (!this.notificationControllers.Any())
				Window.Hide();
		}

		protected override void OnLayoutUpdated()
		{
			base.OnLayoutUpdated();
		}

		public override void OnAsyncTimer()
		{
			base.OnAsyncTimer();

			if (!this.Window.IsVisibleNative)
				return;

			if (this.mouseIn)
				return;
			
			// Each counted tick adds 500 ms; e.g. with a HidePopupDelay of 5 seconds the window
			// closes on the tenth tick that finds it visible and the pointer outside.
			this.shownTime += 500;

			// An open notification center closes the popups at the next counted tick, whatever the
			// delay.
			if (NotificationCenterPlugin.NotificationCenterPluginVisible || this.shownTime >= NotificationCenterPlugin.NotificationsManager.HidePopupDelay.TotalMilliseconds)
				this.Window.Close();
		}

		private void ClearControllers()
		{
			try
			{
				// If a Dispose throws, the list is not cleared and the container keeps its markup;
				// the exception is only logged.
				foreach (var viewController in this.notificationControllers)
					viewController.Dispose();
				this.notificationControllers.Clear();
				this.Window.Browser.UpdateHtml("deal-tickets-container", HtmlAction.SetValue, string.Empty);
			}
			catch (Exception e)
			{
				Core.Instance.Loggers.Log(e);
			}
		}

		private void UpdateBounds()
		{
			var activeWindowBound = Host::TradingPlatform.PresentationLayer.Application.Instance.SettingsManager.ActiveWindowBound;
			// Width is fixed at 238 and height follows the active window minus the same 51-pixel
			// offset used for the location; e.g. an active window with Top 0, Right 1920 and
			// Height 800 gives a 238x749 window, placed at (1682, 51) for the right-hand
			// positions.
			var size = new Size(238, activeWindowBound.Height - 51);
			Point location;

			switch (NotificationCenterPlugin.NotificationsManager.PopupsPosition)
			{
				case global::NotificationCenterPlugin.Model.PopupPosition.TopLeft:
					// Bottom positions add the "bottom" class and top positions remove it; the
					// vertical placement comes from that class in the HTML, since the window
					// itself always starts 51 pixels below the top.
					this.Window.Browser.UpdateHtml(HTML_ID_DT_BODY, HtmlAction.RemoveClass, "bottom");
					location = new Point(activeWindowBound.Left, activeWindowBound.Top + 51);
					break;

				case global::NotificationCenterPlugin.Model.PopupPosition.TopRight:
					this.Window.Browser.UpdateHtml(HTML_ID_DT_BODY, HtmlAction.RemoveClass, "bottom");
					location = new Point(activeWindowBound.Right - size.Width, activeWindowBound.Top + 51);
					break;

				case global::NotificationCenterPlugin.Model.PopupPosition.BottomLeft:
					this.Window.Browser.UpdateHtml(HTML_ID_DT_BODY, HtmlAction.AddClass, "bottom");
					location = new Point(activeWindowBound.Left, activeWindowBound.Top + 51);
					break;

				case global::NotificationCenterPlugin.Model.PopupPosition.BottomRight:
					this.Window.Browser.UpdateHtml(HTML_ID_DT_BODY, HtmlAction.AddClass, "bottom");
					location = new Point(activeWindowBound.Right - size.Width, activeWindowBound.Top + 51);
					break;

				default:
					// Any other position puts the window at the screen origin (0, 0) with the same
					// size.
					location = Point.Empty;
					break;
			}

			this.Window.Bounds = new Rectangle(location, size);
		}

		private void OnNotificationRemove(TradingPlatform.PresentationLayer.Plugins.ViewControllers.ViewController viewController)
		{
			// Removes the popup's markup, drops it from the list and disposes it, in that order;
			// the remaining count then drives the clear-all button, which is shown only for two or
			// more popups.
			this.Window.Browser.UpdateHtml(viewController.ElementId, HtmlAction.RemoveChild, string.Empty);
			this.notificationControllers.Remove(viewController);
			viewController.Dispose();

			this.hideAllButtonViewController.Visible = this.notificationControllers.Count > 1;

			this.UpdateBounds();

			// Resetting the counter gives the remaining popups a full delay after a removal.
			this.shownTime = 0;
		}

		private void Instance_DealTicketReceived(DealTicket dealTicket)
		{
			// Nothing is shown while the notification center is open, when notifications are
			// disabled, or when popups are turned off.
			if (NotificationCenterPlugin.NotificationCenterPluginVisible)
				return;
			if (!NotificationCenterPlugin.NotificationsManager.EnableNotifications)
				return;
			if (!NotificationCenterPlugin.NotificationsManager.ShowPopup)
				return;

			// Picks the enabled custom category with the lowest SortIndex that matches the ticket,
			// and falls back to DefaultCategory when none matches.
			var activeCategory = NotificationCenterPlugin.NotificationsManager.CustomCategories.Where(x => x.Enable).OrderBy(x => x.SortIndex).FirstOrDefault(c => c.IsCategoryForNotification(dealTicket)) ?? NotificationCenterPlugin.NotificationsManager.DefaultCategory;

			if (activeCategory == null)
				return;

			if (!activeCategory.ShowInNotificationCenter)
				return;

			if (!activeCategory.ShowPopup)
				return;

			// Tickets that arrive while MaxPopupsCount popups are already shown are dropped, not
			// queued.
			if (this.notificationControllers.Count >= NotificationCenterPlugin.NotificationsManager.MaxPopupsCount)
				return;

			var viewModel = new global::NotificationCenterPlugin.Model.NotificationPopupViewModel()
			{
				Title = dealTicket.Header,
				Message = dealTicket.Description,
				Time = dealTicket.CreationTime,
				CategoryName = activeCategory.Name,
				BackgroundColour = activeCategory.PopupBackColor,
				TextColour = activeCategory.PopupTextColor,
				DealTicket = dealTicket,
			};

			// OnNotificationRemove is passed as the close callback, so each popup's close button
			// routes back to this class.
			var viewController = new global::NotificationCenterPlugin.ViewControllers.NotificationPopupViewController(this.Window.Browser, viewModel, this.OnNotificationRemove);
			viewController.Initialize();
			viewController.Populate();
			this.notificationControllers.Add(viewController);

			this.hideAllButtonViewController.Visible = this.notificationControllers.Count > 1;

			this.UpdateBounds();

			// A new ticket restarts the countdown for every popup already on screen.
			this.shownTime = 0;
			if (this.notificationControllers.Any() && !this.Window.IsVisibleNative)
				this.Window.Show(null, false);
		}

		private void Window_VisibleChangedNative(INativeWindow obj)
		{
			// Only the hide transition matters: hiding disposes all popups, so the next ticket
			// starts with an empty window.
			if (obj.IsVisibleNative)
				return;
			this.ClearControllers();
			this.shownTime = 0;
		}

		private void HideAllButtonViewController_Click(object sender, EventArgs e)
		{
			// Closing fires VisibleChangedNative, whose handler clears every popup.
			this.Window.Close();
		}

		private void OnMouseEnter(string elementId, object args)
		{
			// Entering resets the count and pauses it, so after the pointer leaves, the window
			// stays for a full delay.
			this.shownTime = 0;
			this.mouseIn = true;
		}

		private void OnMouseLeave(string elementId, object args)
		{
			this.mouseIn = false;
		}
	}
}
