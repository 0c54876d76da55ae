/*
 * Shows a plain branded welcome window whose start button only closes it. Populate fills the
 * welcome text from the application's branding information. Localize builds the header from the
 * translated "Welcome to" prefix and the branded application name. Nothing is returned to the
 * caller.
 */
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

namespace WelcomeScreenPlugin
{
	public sealed class WelcomeScreenPlugin : Plugin
	{
		public static PluginInfo GetInfo()
		{
			return new PluginInfo
			{
				Name = nameof(WelcomeScreenPlugin),
				Title = "Welcome",
				WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
				{
					WindowBehavior = NativeWindowBehavior.Normal,
					CachingBehavior = CachingBehavior.NeverCache,
					HeaderVisible = true
				},
			};
		}

		public override Size DefaultSize => new Size(486, 316);

		public override void Populate(PluginParameters args = null)
		{
			base.Populate(args);
			Window.Browser.UpdateHtml("welcomeTextLabel", HtmlAction.SetInnerHtml, Application.Instance.BrandingInformation.WelcomeScreenText);
		}

		public override void Initialize()
		{
			base.Initialize();
			Window.Browser.AddEventHandler("startButton", "onclick", OnStartButtonClick, stopPropogation: true, "value");
		}

		public override void Localize()
		{
			base.Localize();
			// Only the "Welcome to" prefix is translated; the application name is appended
			// unchanged after a space.
			Window.Browser.UpdateHtml("headerLabel", HtmlAction.SetInnerHtml, "Welcome to".@_() + " " + Application.Instance.BrandingInformation.ApplicationName);
		}

		private void OnStartButtonClick(string elementId, object args)
		{
			Window.Close();
		}
	}
}
