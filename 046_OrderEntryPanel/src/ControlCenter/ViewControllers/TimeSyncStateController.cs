/*
 * Shows a widget while the platform reports a failed system time synchronization, and explains the
 * failure on click. AsyncTick polls the failure state and changes Visible only when that state
 * changes, and UpdateVisibility hides the element with a none attribute. OnClick shows a message
 * box built from the platform's error text and the message prepared by Localize, which must have
 * run first for that message to be set.
 */
using System.Collections.Generic;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using loc = TradingPlatform.BusinessLayer.loc;

namespace ControlCenter.ViewControllers
{
	/// <summary>
	/// Represents a view controller for time synchronization state widget.
	/// </summary>
	internal class TimeSyncStateController : ViewController
	{
		#region fields

		/// <summary>
		/// Null until the first AsyncTick, so that first call always copies the state and sets
		/// Visible.
		/// </summary>
		private bool? isLastSyncFailed;
		private string localizedAdditionalMessage;

		#endregion

		#region constructor

		/// <summary>
		/// Initializes a new instance of the <see cref="TimeSyncStateController"/> class.
		/// </summary>
		/// <param name="bindedObject">Managed html bindable object.</param>
		/// <param name="elementId">HTML element id.</param>
		public TimeSyncStateController(IHtmlBindable bindedObject, string elementId) : base(bindedObject, elementId)
		{
		}

		#endregion

		#region protected methods

		protected override void SubscribeEvents()
		{
			this.BindedObject.AddEventHandler(this.ElementId, JavaScriptEvents.Click, this.OnClick, true, JavaScriptEventProperties.Value);
		}

		protected override void UnsubscribeEvents()
		{
			this.BindedObject.RemoveEventHandler(this.ElementId, JavaScriptEvents.Click, this.OnClick);
		}

		protected override void UpdateVisibility()
		{
			// The none attribute is set when the widget is not visible and removed when it is
			// visible.
			this.BindedObject.UpdateHtml(this.ElementId, this.Visible ? HtmlAction.RemoveAttribute : HtmlAction.SetAttribute, "none");
		}

		#endregion

		#region internal methods

		/// <summary>
		/// Performs async updating.
		/// </summary>
		internal void AsyncTick()
		{
			if (this.isLastSyncFailed != TradingPlatform.BusinessLayer.Core.Instance.TimeUtils.IsSyncFailed)
			{
				this.isLastSyncFailed = TradingPlatform.BusinessLayer.Core.Instance.TimeUtils.IsSyncFailed;
				this.Visible = this.isLastSyncFailed.Value;
			}
		}

		/// <summary>
		/// Occurs when widget localization.
		/// </summary>
		internal void Localize()
		{
			this.localizedAdditionalMessage = string.Format(loc._("The time of your system needs synchronization with the official time. You can get more info by following the '{0}' service."), "https://time.is");
		}

		#endregion

		#region private methods

		/// <summary>
		/// Occurs when widget is clicked.
		/// </summary>
		/// <param name="elementId">Element id.</param>
		/// <param name="args">Args.</param>
		private void OnClick(string elementId, object args)
		{
			// Clicks are ignored unless the last polled state was a failure, and also before any
			// poll has run.
			if (!this.isLastSyncFailed.HasValue || !this.isLastSyncFailed.Value)
				return;

			var messageBoxParams = new MessageBoxParameters { Buttons = MessageBoxButton.OK };
			// With no error text, the localized message is the whole message. Otherwise the error
			// text leads and the localized message is shown as an additional line.
			if (string.IsNullOrEmpty(TradingPlatform.BusinessLayer.Core.Instance.TimeUtils.SyncErrorMessage))
				messageBoxParams.Message = this.localizedAdditionalMessage;
			else
			{
				messageBoxParams.Message = TradingPlatform.BusinessLayer.Core.Instance.TimeUtils.SyncErrorMessage;
				messageBoxParams.AdditionalErrorStrings = new List<string> { this.localizedAdditionalMessage };
			}

			Application.Instance.Notifications.ShowMessageBox(messageBoxParams, this.ElementId);
		}

		#endregion
	}
}
