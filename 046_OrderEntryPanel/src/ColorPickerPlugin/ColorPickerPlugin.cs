/*
 * Runs a popup color picker whose HTML page is driven through the `spectrumObj.spectrum` script
 * object, and passes chosen colors back through a callback supplied in the popup parameters.
 * Initialize wires the close button, the page's "ColorChanged" custom event and the window's
 * visibility change. Populate pushes the initial color, a theme-based palette and the favorites
 * into the page. Each reported color is parsed by TryGetColorFromString and forwarded when it
 * differs from the previous one. Hiding the window forwards the last color again and moves it to
 * the front of a static favorites list, which every instance shares and GeneralSettings saves and
 * restores.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Globalization;
using System.Linq;
using System.Text.RegularExpressions;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

namespace ColorPickerPlugin
{
	public sealed class ColorPickerPlugin : Plugin
	{
		private const string CLOSE_BUTTON_ID = "closeButton";
		/// <summary>
		/// The most recent color is at index 0, and the list is capped at MAX_FAVORITE_COLORS_COUNT
		/// by both Window_VisibleChangedNative and the GeneralSettings setter.
		/// </summary>
		private static List<Color> favoriteColor = new List<Color>();
		private static readonly NumberFormatInfo numberFormatInfo = new NumberFormatInfo() { NumberDecimalSeparator = "." };
		/// <summary>
		/// Accepts "r, g, b" with an optional "rgb(" or "rgba(" prefix, an optional fourth alpha
		/// value and an optional closing parenthesis; groups 2 to 4 hold the channels and group 5
		/// holds the alpha, which is empty when absent.
		/// </summary>
		private static readonly Regex rgba = new Regex(@"(rgba?\()?(\d+),\s?(\d+),\s?(\d+)(?:,\s?(\d+(?:\.\d+)?))?\)?");
		private const int MAX_FAVORITE_COLORS_COUNT = 15;
		/// <summary>
		/// ColorChanged compares against this to suppress repeats, Populate seeds it, and the value
		/// is reset to Color.Empty whenever the window hides.
		/// </summary>
		private Color lastSelectedColor;
		private Action<Color>? colorSelectedAction;

		/// <summary>
		/// Returns the plugin information.
		/// </summary>
		/// <returns></returns>
		public static PluginInfo GetInfo()
		{
			return new()
			{
				Name = nameof(ColorPickerPlugin),

				WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
				{
					WindowBehavior = NativeWindowBehavior.Popup,
					CachingBehavior = CachingBehavior.PerApplication,
					ShowInTaskbar = false,
					WindowDefaultPositionType = NativeWindowDefaultPositionType.CenterScreen,
				},

				SupportedEvents = new string[] { "PopupClose" },
			};
		}

		/// <summary>
		/// Sets the basic size of the plugin window.
		/// </summary>
		public override Size DefaultSize => new(378, 257);

		/// <summary>
		/// Initialize static resources.
		/// </summary>
		public override void Initialize()
		{
			base.Initialize();

			this.Window.Browser.AddEventHandler(CLOSE_BUTTON_ID, HtmlElementEvent.OnClick, this.OnCloseButtonClick, isFunctional: true, getValue: HtmlGetValueAction.OwnerValue);
			// The custom event's args carry the page's color string, which ColorChanged parses.
			this.Window.Browser.AddEventHandler("ColorChanged", HtmlCustomEvent.OnCustomEvent, this.ColorChanged, true, HtmlGetValueAction.OwnerValue);

			// The final color is committed and the favorites are updated when the window becomes
			// hidden, not on each change.
			this.Window.VisibleChangedNative += this.Window_VisibleChangedNative;
		}

		private void ColorChanged(string elementId, object args)
		{
			// A null payload makes Contains throw inside TryGetColorFromString; the exception is
			// logged there and nothing is forwarded.
			if (this.TryGetColorFromString(args?.ToString(), out Color c) && c != this.lastSelectedColor)
			{
				this.colorSelectedAction?.Invoke(c);
				this.lastSelectedColor = c;
			}
		}

		private void Window_VisibleChangedNative(INativeWindow obj)
		{
			if (!obj.IsVisibleNative)
			{
				this.colorSelectedAction?.Invoke(this.lastSelectedColor);

				// Moving an existing color to the front keeps the count unchanged. With 15 stored
				// colors and a new one, Insert makes 16 and SkipLast(1) drops the oldest.
				if (favoriteColor.Contains(this.lastSelectedColor))
				{
					favoriteColor.RemoveAt(favoriteColor.IndexOf(this.lastSelectedColor));
				}

				favoriteColor.Insert(0, this.lastSelectedColor);
				if (favoriteColor.Count > MAX_FAVORITE_COLORS_COUNT)
				{
					favoriteColor = favoriteColor.SkipLast(favoriteColor.Count - MAX_FAVORITE_COLORS_COUNT).ToList();
				}

				// The next opening starts with no prior color unless Populate passes one.
				this.lastSelectedColor = Color.Empty;
			}
		}

		private void OnCloseButtonClick(string elementId, object args)
		{
			this.Window.Close(PluginClosingContext.UserAction);
		}

		/// <summary>
		/// Displays static content.
		/// </summary>
		public override void Populate(PluginParameters? args = null)
		{
			base.Populate(args);

			if (args is not null)
			{
				// The callback is replaced on each Populate that has args; a value that is not an
				// Action<Color> leaves it null, so changes are then not forwarded.
				this.colorSelectedAction = args.GetParam("CALLBACK") as Action<Color>;

				if (args.GetParam("PARAMETER") is Color selectedColor)
				{
					// The color is set first and then made the picker's initial color. Storing it
					// in lastSelectedColor stops a ColorChanged echo of the same color from
					// reaching the callback.
					this.Window.Browser.UpdateHtml(string.Empty, HtmlAction.Script, $"spectrumObj.spectrum(\"set\", \"{ColorPickerPlugin.ToRGBA(selectedColor)}\")");
					this.Window.Browser.UpdateHtml(string.Empty, HtmlAction.Script, $"spectrumObj.spectrum(\"resetInitialColor\")");
					this.lastSelectedColor = selectedColor;
				}
			}

			// Eight palette rows, each starting with a color of the selected theme converted by
			// ToRGBA and followed by fixed hex colors.
			string script = $@"spectrumObj.spectrum(""option"",""palette"",[
          [""{ToRGBA(Application.Instance.Themes.SelectedTheme.SecondaryBackColor)}"",""#000000"",""#2F2F2F"",""#505050"",""#6C6C6C"",""#8F8F8F"",""#ADADAD"",""#CECECE"",""#FFFFFF"",],
          [""{ToRGBA(Application.Instance.Themes.SelectedTheme.MiddleBackColor)}"",""#6E4915"",""#C3822C"",""#9DCC3E"",""#4684C6"",""#29527B"",""#633599"",""#B82674"",""#E15241"",],
          [""{ToRGBA(Application.Instance.Themes.SelectedTheme.PrimaryBackColor)}"",""#F8E6D0"",""#FDF2D0"",""#DCE9D5"",""#D3DFE2"",""#D3E1F1"",""#D8D2E7"",""#E6D2DB"",""#EECDCD"",],
          [""{ToRGBA(Application.Instance.Themes.SelectedTheme.AccentColor)}"",""#F2CDA2"",""#FBE6A2"",""#BCD6AC"",""#A9C3C8"",""#A7C4E5"",""#B2A7D2"",""#CEA8BC"",""#DE9D9B"",],
          [""{ToRGBA(Application.Instance.Themes.SelectedTheme.AccentHoverColor)}"",""#ECB576"",""#F9DA78"",""#9DC384"",""#80A4AD"",""#7CA6D7"",""#8B7DBE"",""#B87E9E"",""#D16D69"",],
          [""{ToRGBA(Application.Instance.Themes.SelectedTheme.AccentTextColor)}"",""#DA954A"",""#EAC451"",""#78A65A"",""#54808C"",""#5083C1"",""#634FA2"",""#9B5277"",""#BB2719"",],
          [""{ToRGBA(Application.Instance.Themes.SelectedTheme.BuyColor)}"",""#A96323"",""#B8922F"",""#48752C"",""#264E5A"",""#25528F"",""#321D70"",""#6B2246"",""#8C1A10"",],
          [""{ToRGBA(Application.Instance.Themes.SelectedTheme.SellColor)}"",""#704215"",""#7A611C"",""#314D1C"",""#18333C"",""#173660"",""#1E134A"",""#46162F"",""#5D0E07"",]
        ])";
			this.Window.Browser.UpdateHtml(string.Empty, HtmlAction.Script, script);

			string colorsString = string.Empty;
			// Walking backwards places the newest favorite last in the selectionPalette array; the
			// trailing comma is valid in a JavaScript array literal.
			for (int i = favoriteColor.Count - 1; i >= 0; i--)
			{
				colorsString += $"\"{ToRGBA(favoriteColor[i])}\",";
			}
			script = "spectrumObj.spectrum(\"option\",\"selectionPalette\", [" + colorsString + "])";
			this.Window.Browser.UpdateHtml(string.Empty, HtmlAction.Script, script);

			((INativeControl)this.Window.Browser).Focus();

			Localize();
		}

		public override void Localize()
		{
			base.Localize();
		}

		/// <summary>
		/// The list of the plugin settings that will be saved with plugin accouding to selected <see cref="CachingBehavior"/> approach.
		/// </summary>
		public static IList<SettingItem> GeneralSettings
		{
			// invoked when saving settings
			get
			{
				List<SettingItem> lst = new List<SettingItem>();
				for (int i = 0; i < favoriteColor.Count; i++)
				{
					// Keys FavoriteColor0, FavoriteColor1 and so on follow list order, so a
					// restore that enumerates in that order rebuilds the same ranking.
					lst.Add(new SettingItemColor($"FavoriteColor{i}", favoriteColor[i])
					{
						VisibilityMode = VisibilityMode.OnlyInner,
					});
				}
				return lst;
			}

			// invoked when loading settings
			set
			{
				// Keys are not read: the setter keeps Color values in enumeration order, skips
				// other values and stops adding after 15.
				favoriteColor.Clear();

				foreach (var newSettingItem in value)
				{
					if (newSettingItem.Value is Color color)
					{
						if (favoriteColor.Count < MAX_FAVORITE_COLORS_COUNT)
						{
							favoriteColor.Add(color);
						}
					}
				}
			}
		}

		internal static string ToRGBA(Color color)
		{
			// Alpha 0–255 is scaled to 0–1 with a "." separator whatever the culture, so A=255
			// gives "rgba(r, g, b, 1)".
			return $"rgba({color.R}, {color.G}, {color.B}, {((decimal)color.A / 255).ToString(numberFormatInfo)})";
		}

		internal static string ToRGBText(Color color)
		{
			return $"{color.R}, {color.G}, {color.B}";
		}

		private string ToHex(Color color)
		{
			return $"#{color.R:X2}{color.G:X2}{color.B:X2}";
		}

		private bool TryGetColorFromString(string? colorString, out Color color)
		{
			try
			{
				if (colorString.Contains("transparent"))
				{
					color = Color.Empty;
					return true;
				}
				else if (rgba.IsMatch(colorString))
				{
					Match match = rgba.Match(colorString);
					// Groups are indexed from the end; the pattern always yields six groups, so
					// these are groups 2 to 5. For example, "rgba(10, 20, 30, 0.5)" gives R=10,
					// G=20, B=30 and A=Math.Round(127.5)=128.
					var r = int.Parse(match.Groups[match.Groups.Count - 4].Value);
					var g = int.Parse(match.Groups[match.Groups.Count - 3].Value);
					var b = int.Parse(match.Groups[match.Groups.Count - 2].Value);
					var alpha = string.IsNullOrEmpty(match.Groups[match.Groups.Count - 1].Value) ? 1.0 : double.Parse(match.Groups[match.Groups.Count - 1].Value, System.Globalization.CultureInfo.InvariantCulture);

					color = Color.FromArgb((int)Math.Round(alpha * 255), r, g, b);
					return true;
				}

				// Strings that are neither "transparent" nor matched by the pattern, such as color
				// names or hex codes, go to the Color type converter; an unconvertible string
				// throws and is handled below.
				var converter = TypeDescriptor.GetConverter(typeof(Color));
				color = (Color)converter.ConvertFromString(colorString);
				return true;
			}
			catch (Exception ex)
			{
				// Any failure, such as an int.Parse overflow or FromArgb rejecting a channel above
				// 255, is logged, and the method returns false with Color.Empty.
				Core.Instance.Loggers.Log(ex);
			}

			color = Color.Empty;
			return false;
		}
	}
}
