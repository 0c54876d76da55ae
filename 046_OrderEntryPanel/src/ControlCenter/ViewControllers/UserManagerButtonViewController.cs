using System;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace ControlCenter.ViewControllers
{
	/// <summary>
	/// The user manager button view controller.
	/// </summary>
	internal class UserManagerButtonViewController : ButtonViewController
	{
		#region constructor

		/// <summary>
		/// Initializes a new instance of the <see cref="UserManagerButtonViewController"/> class.
		/// </summary>
		/// <param name="bindedObject">The binded object.</param>
		/// <param name="elementId">The element id.</param>
		public UserManagerButtonViewController(IHtmlBindable bindedObject, string elementId) : base(bindedObject, elementId)
		{
		}

		#endregion

		#region protected methods

		protected override void OnInitialize()
		{
			base.OnInitialize();
			this.Click += this.UserManagerButtonViewController_Click;
		}

		#endregion

		#region public methods

		/// <summary>
		/// Performs the <see cref="UserManagerButtonViewController" /> cleanup.
		/// </summary>
		public override void Dispose()
		{
			// The handler is removed before base cleanup, matching where OnInitialize added it.
			this.Click -= this.UserManagerButtonViewController_Click;
			base.Dispose();
		}
		#endregion

		#region private methods

		/// <summary>
		/// User manager button click that shows window with user account info.
		/// </summary>
		/// <param name="sender">The event sender.</param>
		/// <param name="e">The <see cref="EventArgs"/> instance containing the event data.</param>
		private void UserManagerButtonViewController_Click(object sender, EventArgs e)
		{
			// The licence window is placed 3 pixels below the button and centred on it; with X 100
			// and width 40 the point's X is 120.
			var bounds = this.Bounds;
			Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
			{
				Name = "UserLicencesManagerScreen",
				Parameters = new PluginParameters().Add("POSITION", new Point(bounds.X + bounds.Width / 2, bounds.Bottom + 3))
			});
		}

		/// <summary>
		/// Performs async updating.
		/// </summary>
		public void AsyncTick()
		{
			// Hidden buttons skip the licence state checks entirely.
			if (!this.Visible)
				return;

			this.BindedObject.UpdateHtml(this.MainElementId, Core.Instance.Licences.State == ConnectionState.Connected ? HtmlAction.SetAttribute : HtmlAction.RemoveAttribute, "loggedIn");
			// The error mark needs both a disconnected state and some error text; a plain
			// disconnect clears it.
			this.BindedObject.UpdateHtml(this.MainElementId, Core.Instance.Licences.State == ConnectionState.Disconnected && !string.IsNullOrEmpty(Core.Instance.Licences.LastErrorText) ? HtmlAction.SetAttribute : HtmlAction.RemoveAttribute, "error");
		}

		#endregion
	}
}
