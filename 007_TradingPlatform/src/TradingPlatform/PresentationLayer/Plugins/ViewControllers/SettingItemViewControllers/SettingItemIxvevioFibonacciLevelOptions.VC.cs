/*
 * Adds a variant of the Fibonacci level options editor. New levels are
 * IxvevioFibonacciLevelOptions styled in the selected theme's warning colour, and each level is
 * edited by an IxvevioFibonacciLevelViewController.
 */
namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers.SettingItemViewControllers
{
	using TradingPlatform.BusinessLayer;
	using TradingPlatform.BusinessLayer.Utils;
	using 넎;
	using 냤;

	/// <summary>
	/// Represents an attribute setting control for plugin setting control.
	/// </summary>
	public partial class SettingItemIxvevioFibonacciLevelOptionsViewController : SettingItemFibonacciLevelOptionsViewController
	{
		/// <summary>
		/// The base class is given the FibonacciGoldenRatioLevels template.
		/// </summary>
		public SettingItemIxvevioFibonacciLevelOptionsViewController(IHtmlBindable bindedObject, SettingItem settingItem, string parentId = null)
			: base(bindedObject, settingItem, parentId, FibonacciGoldenRatioLevels)
		{
		}

		/// <inheritdoc />
		protected override FibonacciLevelOptions CreateNewFibonacciLevel()
		{
			// A new level gets a solid line of width 2 and caption text, both in the theme's
			// warning colour at the moment of creation, plus the base class's defaultFont for the
			// caption.
			return new IxvevioFibonacciLevelOptions()
			{
				Line = new ColorStyleWidth(Application.Instance.Themes.SelectedTheme.WarningColor, LineStyle.Solid, 2),
				CaptionFont = defaultFont,
				CaptionFontColor = Application.Instance.Themes.SelectedTheme.WarningColor
			};
		}

		private protected override FibonacciViewController CreateFibonacciViewController(FibonacciLevelOptions fibonacciLevelOptions)
		{
			// The parent id is this control's ElementId plus a fixed suffix, so every level editor
			// created here receives the same parent id.
			return new IxvevioFibonacciLevelViewController(BindedObject, fibonacciLevelOptions, ElementId + "FibRetracementStudyView_ック");
		}
	}
}
