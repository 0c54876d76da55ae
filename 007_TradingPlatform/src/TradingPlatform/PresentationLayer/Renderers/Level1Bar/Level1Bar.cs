/*
 * Renders a toolbar of Level 1 items, each a header label paired with a formatted value. The
 * toolbar owns the background brush, pen and fonts, and each item reads those fonts from its
 * parent. RefreshItems makes each visible item pull its value through its RequestValue delegate.
 * CalcClientRectangle must run before Draw, because it measures header and value and stores the
 * sizes Draw uses to split the item's rectangle. Theme changes pass from the toolbar to every item
 * and rebuild their colors and brushes.
 */
using System;
using System.Collections;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using g;
using TradingPlatform.PresentationLayer.Renderers.Helpers;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Renderers;
using TradingPlatform.PresentationLayer.Plugins.Renderers.Level1Bar;
using TradingPlatform.PresentationLayer.Renderers.Toolbar;

namespace TradingPlatform.PresentationLayer.Renderers.Level1Bar
{
	public class Level1ToolbarRenderer : ToolBarRenderer
	{
		/// <summary>
		/// Initial background until OnThemeChanged assigns the theme color through BackGroundColor,
		/// whose setter rebuilds both this brush and the pen.
		/// </summary>
		private Brush backgroundBrush = new SolidBrush(Color.FromArgb(26, 36, 44));


		private Pen backgroundPen = new Pen(Color.FromArgb(26, 36, 44));


		private Color backGroundColor = Color.Empty;

		private Font defaultHeaderFont;

		private Font defaultValueFont;

		/// <summary>
		/// HeaderFont and ValueFont take precedence; items fall back to the Default fonts when
		/// these are null.
		/// </summary>
		private Font headerFont;

		private Font valueFont;


		public Color BackGroundColor
		{
			get
			{
				return backGroundColor;
			}
			set
			{
				backGroundColor = value;
				backgroundBrush = new SolidBrush(backGroundColor);
				backgroundPen = new Pen(backGroundColor);
			}
		}

		public Font DefaultHeaderFont
		{
			get
			{
				return defaultHeaderFont;
			}
			set
			{
				defaultHeaderFont = value;
			}
		}

		public Font DefaultValueFont
		{
			get
			{
				return defaultValueFont;
			}
			set
			{
				defaultValueFont = value;
			}
		}

		public Font HeaderFont
		{
			get
			{
				return headerFont;
			}
			set
			{
				headerFont = value;
			}
		}

		public Font ValueFont
		{
			get
			{
				return valueFont;
			}
			set
			{
				valueFont = value;
			}
		}

		public Level1ToolbarRenderer(INativeWindow window)
			: base(window)
		{
		}

		/// <summary>
		/// Insets the painted area 5 px on the left and right and trims 5 px from the bottom: a
		/// 200×40 client area at x=0 is painted at x=5, width 190, height 35.
		/// </summary>
		protected override void DrawBackGround(Graphics gr, Rectangle clientRectangle)
		{
			base.DrawBackGround(gr, clientRectangle);
			Rectangle rectangle = clientRectangle;
			rectangle.Width -= 10;
			rectangle.X += 5;
			rectangle.Height -= 5;
			난.난낸.낿(gr, rectangle, 5, null, backgroundBrush, default(Color), backgroundPen, false, null, null, false, false, 2);
		}

		/// <summary>
		/// Items are updated before the toolbar's own colors; the arrow controls get the same
		/// secondary background color.
		/// </summary>
		public override void OnThemeChanged()
		{
			base.OnThemeChanged();
			foreach (ToolBarRendererBaseItem item in Items)
			{
				item.OnThemeChanged();
			}
			BackGroundColor = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;
			leftArrow.BackGroundColor = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;
			rightArrow.BackGroundColor = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;
		}

		/// <summary>
		/// Only visible Level 1 items pull fresh values, so hidden ones keep their old text;
		/// BGisDirty runs after all updates.
		/// </summary>
		public void RefreshItems()
		{
			foreach (ToolBarRendererBaseItem item in Items)
			{
				if (item is ToolbarRendererLevel1Item toolbarRendererLevel1Item && toolbarRendererLevel1Item.Visible)
				{
					toolbarRendererLevel1Item.UpdateValue();
				}
			}
			BGisDirty();
		}
	}
	/// <summary>
	/// One header/value cell of the bar, configurable through Settings; its setting ids are built
	/// from the base Id, so saved settings map back to an item only through that Id.
	/// </summary>
	public class ToolbarRendererLevel1Item : ToolBarRendererBaseItem, ICustomizable
	{
		private const int DefaultMargin = 5;

		public const string VISIBLE_SETTING = "Visible";

		private const string TITLE_SETTING = "TitleText";

		public const string PRIORITY_INDEX_SETTING = "PriorityIndex";

		public const string PRIORITY_ROW_INDEX_SETTING = "PriorityRowIndex";

		private const string EMPTY_VALUE_PLACEHOLDER = "0";

		private Level1barLabelPlacement labelPlacement;

		protected object value;

		private Color headerColor;


		private Color headerBackgroundColor;


		private Color defaultValueColor;


		private Color defaultValueBackgroundColor;

		private StringFormat defaultValueStringFormat;

		private Font lastValueFont;

		private Brush headerBackgroundBrush;

		private Brush headerFontBrush;

		protected Brush defaultValueFontBrush;

		protected Brush defaultValueBackgroundBrush;

		protected Brush valueFontBrush;

		protected Brush valueBackgroundBrush;

		private readonly StringFormat normalStringFormat;

		private readonly StringFormat noWrapStringFormat;

		private int labelWidth;

		private int valueWidth;

		private int labelHeight;

		private int valueHeight;

		private string defaultHeader;

		private string customHeader;

		private string headerText;

		private string valueText;

		private string localizedHeader;

		private Func<ToolbarRendererLevel1DataItem> requestValue;

		internal string VisibleSettingId => base.Id + qf.냬낾();

		private string HeaderSettingId => base.Id + qf.냣낧();

		private string PriorityIndexSettingId => base.Id + qf.냣냲();

		private string PriorityRowIndexSettingId => base.Id + qf.냣넂();

		public Level1barLabelPlacement LabelPlacement
		{
			get
			{
				return labelPlacement;
			}
			set
			{
				labelPlacement = value;
			}
		}

		public Color HeaderColor
		{
			get
			{
				return headerColor;
			}
			set
			{
				headerColor = value;
				headerFontBrush = new SolidBrush(headerColor);
			}
		}

		public Color HeaderBackgroundColor
		{
			get
			{
				return headerBackgroundColor;
			}
			set
			{
				headerBackgroundColor = value;
				headerBackgroundBrush = new SolidBrush(headerBackgroundColor);
			}
		}

		/// <summary>
		/// Also resets the active value brush to the new default, replacing any brush a subclass
		/// had set for the current value; the background setter below does the same.
		/// </summary>
		public Color DefaultValueColor
		{
			get
			{
				return defaultValueColor;
			}
			set
			{
				defaultValueColor = value;
				defaultValueFontBrush = new SolidBrush(defaultValueColor);
				valueFontBrush = defaultValueFontBrush;
			}
		}

		public Color DefaultValueBackgroundColor
		{
			get
			{
				return defaultValueBackgroundColor;
			}
			set
			{
				defaultValueBackgroundColor = value;
				defaultValueBackgroundBrush = new SolidBrush(defaultValueBackgroundColor);
				valueBackgroundBrush = defaultValueBackgroundBrush;
			}
		}

		/// <summary>
		/// Null when the parent is not a Level1ToolbarRenderer or has neither font; Draw,
		/// CalcClientRectangle and Height all treat a missing font as nothing to lay out.
		/// </summary>
		public Font HeaderFont
		{
			get
			{
				if (base.parentToolbar is Level1ToolbarRenderer parentToolbar)
				{
					return parentToolbar.HeaderFont ?? parentToolbar.DefaultHeaderFont;
				}
				return null;
			}
		}

		public Font ValueFont
		{
			get
			{
				if (base.parentToolbar is Level1ToolbarRenderer parentToolbar)
				{
					return parentToolbar.ValueFont ?? parentToolbar.DefaultValueFont;
				}
				return null;
			}
		}

		/// <summary>
		/// With the label above, heights add (14 + 16 = 30); beside it, the taller wins (16); zero
		/// when either font is missing.
		/// </summary>
		public int Height
		{
			get
			{
				int height = 0;
				if (HeaderFont != null && ValueFont != null)
				{
					int headerHeight = (int)HeaderFont.GetHeight();
					int valueFontHeight = (int)ValueFont.GetHeight();
					height = ((LabelPlacement == Level1barLabelPlacement.Above) ? (headerHeight + valueFontHeight) : Math.Max(headerHeight, valueFontHeight));
				}
				return height;
			}
		}

		public string DefaultHeader
		{
			get
			{
				return defaultHeader;
			}
			set
			{
				defaultHeader = value;
			}
		}

		public string CustomHeader
		{
			get
			{
				return customHeader;
			}
			set
			{
				customHeader = value;
				HeaderText = customHeader;
			}
		}

		/// <summary>
		/// An empty header falls back to DefaultHeader and caches it in headerText, so a later
		/// DefaultHeader change shows only after HeaderText is cleared; setting it relocalizes at
		/// once.
		/// </summary>
		public string HeaderText
		{
			get
			{
				if (string.IsNullOrEmpty(headerText))
				{
					headerText = DefaultHeader;
				}
				return headerText;
			}
			set
			{
				headerText = value;
				Localize();
			}
		}

		public string ValueText
		{
			get
			{
				return valueText;
			}
			set
			{
				valueText = value;
			}
		}

		public double TopMargin => parentToolbar.Padding.Top;

		public double BottomMargin => parentToolbar.Padding.Bottom;

		public Func<ToolbarRendererLevel1DataItem> RequestValue
		{
			get
			{
				return requestValue;
			}
			set
			{
				requestValue = value;
			}
		}

		public override string Name => HeaderText;

		/// <summary>
		/// The getter builds four settings: the visibility switch, the custom header enabled only
		/// while visible, and two hidden integers for sort and row order. The setter ignores null,
		/// applies only the ids present, and casts values directly, so a value of the wrong type
		/// throws InvalidCastException.
		/// </summary>
		public virtual IList<SettingItem> Settings
		{
			get
			{
				List<SettingItem> list = new List<SettingItem>();
				SettingItemRelationEnability relation = new SettingItemRelationEnability(VisibleSettingId, true);
				list.Add(new SettingItemBooleanSwitcher(VisibleSettingId, Visible)
				{
					Text = loc._(qf.냎낺() + DefaultHeader, null, qf.냣냏())
				});
				list.Add(new SettingItemString(HeaderSettingId, CustomHeader)
				{
					Text = loc._(qf.냣널(), null, qf.냣냏()),
					Relation = relation
				});
				list.Add(new SettingItemInteger(PriorityIndexSettingId, SortIndex)
				{
					VisibilityMode = VisibilityMode.Never
				});
				list.Add(new SettingItemInteger(PriorityRowIndexSettingId, RowIndex)
				{
					VisibilityMode = VisibilityMode.Never
				});
				return list;
			}
			set
			{
				if (value == null)
				{
					return;
				}
				Dictionary<string, SettingItem> dictionary = new SettingsHolder(value);
				if (dictionary.TryGetValue(VisibleSettingId, out var settingItem))
				{
					Visible = (bool)settingItem.Value;
				}
				if (dictionary.TryGetValue(HeaderSettingId, out settingItem))
				{
					// Goes through CustomHeader so HeaderText and the localized header update as
					// well.
					CustomHeader = (string)settingItem.Value;
				}
				if (dictionary.TryGetValue(PriorityIndexSettingId, out settingItem))
				{
					SortIndex = (int)settingItem.Value;
				}
				if (dictionary.TryGetValue(PriorityRowIndexSettingId, out settingItem))
				{
					RowIndex = (int)settingItem.Value;
				}
			}
		}

		/// <summary>
		/// OnThemeChanged runs last so that every brush exists before the first Draw.
		/// </summary>
		public ToolbarRendererLevel1Item()
		{
			defaultValueStringFormat = new StringFormat
			{
				Alignment = StringAlignment.Near,
				LineAlignment = StringAlignment.Near,
				FormatFlags = StringFormatFlags.NoWrap
			};
			normalStringFormat = new StringFormat
			{
				Alignment = StringAlignment.Near,
				LineAlignment = StringAlignment.Center,
				FormatFlags = StringFormatFlags.NoWrap
			};
			noWrapStringFormat = new StringFormat
			{
				FormatFlags = StringFormatFlags.MeasureTrailingSpaces
			};
			OnThemeChanged();
		}

		/// <summary>
		/// Uses the widths and heights stored by CalcClientRectangle. Above: a label strip
		/// labelHeight tall with the value directly below. Beside: the label labelWidth wide with
		/// the value to its right, both widened 2 px on each side so the two fills overlap by 4 px.
		/// </summary>
		public override void Draw(Graphics gr)
		{
			base.Draw(gr);
			if (HeaderFont == null || ValueFont == null)
			{
				return;
			}
			Rectangle rectangle;
			Rectangle rectangle2;
			if (LabelPlacement == Level1barLabelPlacement.Above)
			{
				rectangle = base.ClientRectangle;
				rectangle.Height = labelHeight;
				rectangle2 = base.ClientRectangle;
				rectangle2.Y = rectangle.Bottom;
				rectangle2.Height = valueHeight;
			}
			else
			{
				rectangle = base.ClientRectangle;
				rectangle.Width = labelWidth;
				rectangle2 = base.ClientRectangle;
				rectangle2.X = rectangle.Right;
				rectangle2.Width = valueWidth;
				rectangle.Inflate(2, 0);
				rectangle2.Inflate(2, 0);
			}
			// localizedHeader stays empty until Localize runs; the raw header text is shown
			// meanwhile.
			if (string.IsNullOrEmpty(localizedHeader))
			{
				localizedHeader = HeaderText;
			}
			gr.FillRectangle(headerBackgroundBrush, rectangle);
			gr.FillRectangle(valueBackgroundBrush, rectangle2);
			gr.DrawString(localizedHeader, HeaderFont, headerFontBrush, rectangle, normalStringFormat);
			gr.DrawString(ValueText, ValueFont, valueFontBrush, rectangle2, normalStringFormat);
		}

		/// <summary>
		/// Inflate(0, -3) moves the top down 3 px; the height is then replaced from the
		/// measurements when both fonts are present.
		/// </summary>
		public override void CalcClientRectangle(int x, int y, Graphics gr)
		{
			base.CalcClientRectangle(x, y, gr);
			base.ClientRectangle.X = x;
			base.ClientRectangle.Y = y;
			base.ClientRectangle.Inflate(0, -3);
			if (HeaderFont != null && ValueFont != null)
			{
				if (string.IsNullOrEmpty(localizedHeader))
				{
					localizedHeader = HeaderText;
				}
				labelWidth = (int)gr.MeasureString(localizedHeader, HeaderFont, int.MaxValue, noWrapStringFormat).Width + 1;
				int measuredValueWidth = (int)gr.MeasureString(ValueText, ValueFont).Width + 1;
				// valueWidth only grows, so a shorter value does not shrink the item: 40 px stays
				// 40 when a 22 px value arrives. It is replaced outright only after a font change
				// (NeedResize) or ResetSize.
				if (NeedResize())
				{
					valueWidth = measuredValueWidth;
				}
				else if (measuredValueWidth > valueWidth)
				{
					valueWidth = measuredValueWidth;
				}
				labelHeight = (int)gr.MeasureString(HeaderText, HeaderFont).Height;
				// An empty value is measured on a fixed qf string so the value row keeps a height.
				valueHeight = (int)gr.MeasureString(string.IsNullOrEmpty(ValueText) ? qf.너냲() : ValueText, ValueFont).Height;
				// Above: widths 60 and 40 give 60, height 14 + 16 = 30. Beside: width 60 + 40 =
				// 100, height max(14, 16) = 16.
				if (LabelPlacement == Level1barLabelPlacement.Above)
				{
					base.ClientRectangle.Width = Math.Max(labelWidth, valueWidth);
					base.ClientRectangle.Height = labelHeight + valueHeight;
				}
				else
				{
					base.ClientRectangle.Height = Math.Max(labelHeight, valueHeight);
					base.ClientRectangle.Width = labelWidth + valueWidth;
				}
			}
		}

		/// <summary>
		/// A missing delegate or result sets ValueText to null, while value is replaced only by a
		/// non-null result, so the last value survives gaps. Exceptions are logged, not thrown, so
		/// one failing item does not stop RefreshItems for the rest.
		/// </summary>
		public virtual void UpdateValue()
		{
			try
			{
				ToolbarRendererLevel1DataItem toolbarRendererLevel1DataItem = RequestValue?.Invoke();
				ValueText = toolbarRendererLevel1DataItem?.FormatedValue;
				if (toolbarRendererLevel1DataItem?.Value != null)
				{
					value = toolbarRendererLevel1DataItem.Value;
				}
			}
			catch (Exception ex)
			{
				Core.Instance.Loggers.Log(ex);
			}
		}

		public void Localize()
		{
			localizedHeader = loc._(HeaderText, null, qf.냣냏());
		}

		/// <summary>
		/// Header and value backgrounds become transparent so the toolbar background shows through;
		/// text colors come from the selected theme.
		/// </summary>
		public override void OnThemeChanged()
		{
			base.OnThemeChanged();
			HeaderColor = Application.Instance.Themes.SelectedTheme.SecondaryTextColor;
			HeaderBackgroundColor = Color.Transparent;
			DefaultValueColor = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
			DefaultValueBackgroundColor = Color.Transparent;
			valueFontBrush = defaultValueFontBrush;
			valueBackgroundBrush = defaultValueBackgroundBrush;
		}

		/// <summary>
		/// Detects a font change by comparing family name, size and style with the font seen on the
		/// previous call; the first call only records the font and returns false. Sizes 10 then 11
		/// return true once, then false.
		/// </summary>
		protected virtual bool NeedResize()
		{
			if (lastValueFont != null && (ValueFont.FontFamily.Name != lastValueFont.FontFamily.Name || ValueFont.Size != lastValueFont.Size || ValueFont.Style != lastValueFont.Style))
			{
				lastValueFont = ValueFont;
				return true;
			}
			lastValueFont = ValueFont;
			return false;
		}

		/// <summary>
		/// Lets the next CalcClientRectangle take the measured value width even when it is smaller.
		/// </summary>
		public void ResetSize()
		{
			valueWidth = 0;
		}
	}
}
