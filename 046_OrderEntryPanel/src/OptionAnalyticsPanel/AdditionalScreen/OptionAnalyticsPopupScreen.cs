/*
 * Shows one of three option analytics settings screens in a small popup window, chosen by the
 * parameters it is given. Populate reads an OptionAnalyticsPopupParameters object, clears any
 * screen already shown, and builds the new screen on the window's browser. It then populates and
 * localizes that screen and fits the window to the resulting HTML. Timer ticks and disposal are
 * passed on to whichever screen is current.
 */
namespace OptionAnalyticsPanel.AdditionalScreen
{
	using System.Drawing;
	using global::OptionAnalyticsPanel.AdditionalScreens.OptionAnalyticsPopupScreen.Screens;
	using global::OptionAnalyticsPanel.Business;
	using global::OptionAnalyticsPanel.InnerRenderers;
	using TradingPlatform.BusinessLayer;
	using TradingPlatform.PresentationLayer.Plugins;

	/// <summary>
	/// Popup window that hosts the option analytics additional screens.
	/// </summary>
	public class OptionAnalyticsPopupScreen : Plugin
	{
		/// <summary>
		/// The screen currently shown. Each Populate call that carries parameters replaces it, and
		/// it receives the window's timer and dispose calls.
		/// </summary>
		private IOptionAnalyticsPopupScreen screen;

		public static PluginInfo GetInfo()
		{
			return new PluginInfo
			{
				Name = nameof(OptionAnalyticsPopupScreen),
				TemplateName = @"OptionAnalyticsAdditionalScreens.html",
				FolderName = nameof(OptionAnalyticsPanel),
				WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
				{
					WindowDefaultPositionType = NativeWindowDefaultPositionType.CursorCenter,
					CachingBehavior = CachingBehavior.PerSecurityAccount,
					ResizeMode = NativeResizeMode.NoResize,
					WindowBehavior = NativeWindowBehavior.PopupWindow,
					ShowInTaskbar = false,
				},
			};
		}

		public override Size DefaultSize
		{
			get
			{
				return new Size(210, 360);
			}
		}

		public override void Initialize()
		{
			base.Initialize();
		}

		public override void Populate(PluginParameters args = null)
		{
			base.Populate(args);

			// A missing "PARAMETER" entry or an object of another type gives null, and the window
			// keeps whatever it already showed.
			OptionAnalyticsPopupParameters options = args?.GetParam("PARAMETER") as OptionAnalyticsPopupParameters;

			if (options == null)
			{
				return;
			}

			if (this.screen != null)
			{
				// Empties the previous screen's markup and unhooks its controllers before a new
				// screen takes over the same browser elements.
				this.screen.PrepareAndClear();
			}

			// Parameter is cast according to ScreenType. Series expects an IOptionAnalyticsData,
			// while Overlay and WhatIf expect an AnalyticsRenderer. Any other object throws
			// InvalidCastException.
			switch (options.ScreenType)
			{
				case OptionAnalyticsPopupScreenType.Series:
					this.screen = new SeriePopupScreen((IOptionAnalyticsData)options.Parameter, this.Window.Browser);
					break;
				case OptionAnalyticsPopupScreenType.Overlay:
					this.screen = new OverlayPopupScreen((AnalyticsRenderer)options.Parameter, this.Window.Browser);
					break;
				case OptionAnalyticsPopupScreenType.WhatIf:
					this.screen = new WhatIfPopupScreen((AnalyticsRenderer)options.Parameter, this.Window.Browser);
					break;
				default:
					break;
			}

			this.screen.Populate();
			this.screen.Localize();
			// Sizing runs after Localize, so the window fits the final localized text rather than
			// the template defaults.
			this.AutoSizeWindowToHTMLContent();
		}

		public override ConnectionDependency GetConnectionStateDependency()
		{
			return ConnectionDependency.NoDependency;
		}

		public override void OnAsyncTimer()
		{
			base.OnAsyncTimer();
			this.screen?.OnAsyncTimer();
		}

		public override void Dispose()
		{
			base.Dispose();
			this.screen?.Dispose();
		}
	}
}
