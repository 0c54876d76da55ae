/*
 * Holds the appearance settings of a chart info window (line style, window background, label
 * background, two fonts, and label and value font colors) and exposes them through ICustomizable.
 * The Settings getter builds setting items from the current values, all inside one separator group
 * that is expanded by default. The setter reads values back under the same names. OnThemeChanged
 * re-derives every color from the selected theme, which overwrites colors chosen through Settings.
 */
namespace TradingPlatform.PresentationLayer.Plugins.ChartTools
{
	using System.Collections.Generic;
	using System.Drawing;
	using TradingPlatform.BusinessLayer;
	using static TradingPlatform.PresentationLayer.Plugins.Resources;
	using TradingPlatform.BusinessLayer.Utils;

	/// <summary>
	/// Defines base appearance and settings for line
	/// Determines appearance of a 'Info window' 
	/// </summary>
	internal class InfoWindowDefinition : ICustomizable, IThemeChanged
	{
		#region Properties

		public LineOptions LineSettings
		{
			get { return lineSettings; }
			private set { lineSettings = value; }
		}

		internal Color BackgroundColor
		{
			get { return backgroundColor; }
			private set { backgroundColor = value; }
		}

		internal Color LabelsBackgroundColor
		{
			get { return labelsBackgroundColor; }
			private set { labelsBackgroundColor = value; }
		}

		internal Color LabelsFontColor
		{
			get { return labelsFontColor; }
			private set { labelsFontColor = value; }
		}

		internal Color ValuesFontColor
		{
			get { return valuesFontColor; }
			private set { valuesFontColor = value; }
		}

		internal Font LabelsFont
		{
			get { return labelsFont; }
			private set { labelsFont = value; }
		}

		internal Font ValuesFont
		{
			get { return valuesFont; }
			private set { valuesFont = value; }
		}

		#endregion Properties

		#region Private Fields

		/// <summary>
		/// The four Color fields are not set by the constructor and hold default(Color) until
		/// OnThemeChanged or the Settings setter assigns them.
		/// </summary>
		private LineOptions lineSettings;
		private Color backgroundColor;
		private Color labelsBackgroundColor;
		private Color labelsFontColor;
		private Color valuesFontColor;
		private Font labelsFont;
		private Font valuesFont;
		#endregion Private Fields

		public InfoWindowDefinition()
		{
			// The line starts one pixel wide and solid, in the selected theme's warning color.
			LineSettings = new LineOptions
			{
				Color = Application.Instance.Themes.SelectedTheme.WarningColor,
				Width = 1,
				LineStyle = LineStyle.Solid,
				WithCheckBox = false,
			};
			LabelsFont = Fonts.InfoWindowDefault;
			ValuesFont = Fonts.InfoWindowDefault;
		}

		#region ICustomizable implementation

		public IList<SettingItem> Settings
		{
			get
			{
				// A new list is built on every read, from the property values current at that
				// moment.
				List<SettingItem> settings = new List<SettingItem>();
				SettingItemSeparatorGroup separatorGroup = new SettingItemSeparatorGroup(loc._(g.qf.낒냇(), null, g.qf.냬냵()), 100)
				{
					DefaultExpandedState = true
				};

				// The first constructor argument of each item is the name the setter looks it up
				// by, so each name here must match the one used in the setter.
				var line = new SettingItemLineOptions(g.qf.냬냚(), LineSettings, 10)
				{
					Text = loc._(g.qf.낭넆(), null, g.qf.냬냵()),
					SeparatorGroup = separatorGroup
				};

				var backgroundColor = new SettingItemColor(g.qf.냬냇(), BackgroundColor, 20)
				{
					Text = loc._(g.qf.냬넁(), null, g.qf.냬냵()),
					SeparatorGroup = separatorGroup,
					ColorText = loc._(g.qf.넌낡(), null, g.qf.냬냵()),
					AllowDisableColor = true
				};

				var labelsFont = new SettingItemFont(g.qf.냬넏(), LabelsFont, 30)
				{
					Text = loc._(g.qf.냬냧(), null, g.qf.냬냵()),
					SeparatorGroup = separatorGroup
				};

				var valuesFont = new SettingItemFont(g.qf.냬냪(), ValuesFont, 30)
				{
					Text = loc._(g.qf.냬냟(), null, g.qf.냬냵()),
					SeparatorGroup = separatorGroup
				};

				var labelsBackgroundColor = new SettingItemColor(g.qf.냬넑(), LabelsBackgroundColor, 35)
				{
					Text = loc._(g.qf.냬낵(), null, g.qf.냬냵()),
					SeparatorGroup = separatorGroup,
					ColorText = loc._(g.qf.넌낡(), null, g.qf.냬냵()),
					AllowDisableColor = true
				};

				// Label and value font colors are edited as one pair item. The setter maps Color1
				// to the label color and Color2 to the value color, so the order of the PairColor
				// arguments must stay the same as there.
				var pairColor = new SettingItemPairColor(g.qf.냬났(), new PairColor(LabelsFontColor, ValuesFontColor, loc._(g.qf.냬낡(), null, g.qf.냬냵()), loc._(g.qf.냬낲(), null, g.qf.냬냵())), 50)
				{
					Text = loc._(g.qf.냬낕(), null, g.qf.냬냵()),
					SeparatorGroup = separatorGroup
				};

				settings.Add(line);
				settings.Add(backgroundColor);
				settings.Add(labelsFont);
				settings.Add(valuesFont);
				settings.Add(labelsBackgroundColor);
				settings.Add(pairColor);

				return settings;
			}
			set
			{
				// Each GetValueOrDefault call passes the current value as the fallback, so a list
				// that lacks a name leaves that property unchanged.
				LineSettings = value.GetValueOrDefault<LineOptions>(LineSettings, g.qf.냬냚());
				BackgroundColor = value.GetValueOrDefault<Color>(BackgroundColor, g.qf.냬냇());
				LabelsBackgroundColor = value.GetValueOrDefault<Color>(LabelsBackgroundColor, g.qf.냬넑());

				LabelsFont = value.GetValueOrDefault<Font>(LabelsFont, g.qf.냬넏());
				ValuesFont = value.GetValueOrDefault<Font>(ValuesFont, g.qf.냬냪());

				// The pair is applied only when an item is found under its name; otherwise both
				// font colors keep their values.
				if (value.TryGetValue(g.qf.냬났(), out PairColor pairColor))
				{
					LabelsFontColor = pairColor.Color1;
					ValuesFontColor = pairColor.Color2;
				}
			}
		}
		#endregion ICustomizable implementation

		public void OnThemeChanged()
		{
			// The color is set on the existing LineOptions object rather than replacing it, so the
			// width and style already held there survive a theme change.
			LineSettings.Color = Application.Instance.Themes.SelectedTheme.WarningColor;

			// FromArgb(alpha, color) keeps the theme color's RGB and replaces its alpha. An alpha
			// of 50 of 255 gives the window fill about 20% opacity, and 204 gives the label
			// background 80%.
			BackgroundColor = Color.FromArgb(50, Application.Instance.Themes.SelectedTheme.WarningColor);
			LabelsBackgroundColor = Color.FromArgb(204, Application.Instance.Themes.SelectedTheme.SecondaryBackColor);
			LabelsFontColor = Application.Instance.Themes.SelectedTheme.WarningColor;
			ValuesFontColor = Application.Instance.Themes.SelectedTheme.WarningColor;
		}
	}
}
