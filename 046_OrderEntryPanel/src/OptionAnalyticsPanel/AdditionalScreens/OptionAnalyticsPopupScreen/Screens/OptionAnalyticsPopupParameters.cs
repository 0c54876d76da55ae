namespace OptionAnalyticsPanel.AdditionalScreens.OptionAnalyticsPopupScreen.Screens
{
	/// <summary>
	/// Parameters passed to the option analytics popup window.
	/// </summary>
	public class OptionAnalyticsPopupParameters
	{
		/// <summary>
		/// Selects which screen the popup builds and how Parameter is cast.
		/// </summary>
		public OptionAnalyticsPopupScreenType ScreenType
		{
			get;
			set;
		}

		/// <summary>
		/// Series expects IOptionAnalyticsData. Overlay and WhatIf expect AnalyticsRenderer. Any
		/// other type fails the cast in Populate.
		/// </summary>
		public object Parameter
		{
			get;
			set;
		}
	}
}
