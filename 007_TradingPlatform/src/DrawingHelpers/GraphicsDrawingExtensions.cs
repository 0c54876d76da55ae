/*
 * Draws themed shapes onto a System.Drawing Graphics: rectangles with any mix of rounded and
 * square corners and optional fill, border, highlight and text, strings with a one-pixel shadow,
 * and checkbox boxes. The rounded-rectangle overloads all lead into the one that takes a
 * RectangleEdgeFilter and a text location, which builds the outline path and does all of the
 * painting. DrawCheckBox picks one pen and two brushes from a CheckBoxPalette by check state,
 * selection and hover, then draws a small rounded box through that path builder. CheckBoxPalette
 * holds those pens and brushes and rebuilds them from the application's selected theme when it is
 * constructed and whenever OnThemeChanged is called.
 */
using System.Drawing;
using System.Drawing.Drawing2D;
using TradingPlatform.PresentationLayer.Plugins;
using static TradingPlatform.PresentationLayer.Plugins.Resources;
using TradingPlatform.PresentationLayer.Renderers;
using TradingPlatform.PresentationLayer.Renderers.Table;

namespace DrawingHelpers
{
	internal static class GraphicsDrawingExtensions
	{
		/// <summary>
		/// Holds a border pen, a background brush and a check brush for each of the eight
		/// combinations of checked or unchecked, hovered or not, and selected or not, so
		/// DrawCheckBox can pick a ready-made set on every paint.
		/// </summary>
		internal class CheckBoxPalette : IThemeChanged
		{
			/// <summary>
			/// Fields come in groups of three (border pen, background brush, check brush) per state
			/// combination; each is filled by OnThemeChanged and exposed through the property of
			/// the same name.
			/// </summary>
			private Pen borderUncheckedPen;

			private SolidBrush backgroundUncheckedBrush;

			private SolidBrush checkUncheckedBrush;

			private Pen borderCheckedPen;

			private SolidBrush backgroundCheckedBrush;

			private SolidBrush checkCheckedBrush;

			private Pen borderUncheckedHoveredPen;

			private SolidBrush backgroundUncheckedHoveredBrush;

			private SolidBrush checkUncheckedHoveredBrush;

			private Pen borderCheckedHoveredPen;

			private SolidBrush backgroundCheckedHoveredBrush;

			private SolidBrush checkCheckedHoveredBrush;

			private Pen borderUncheckedSelectedPen;

			private SolidBrush backgroundUncheckedSelectedBrush;

			private SolidBrush checkUncheckedSelectedBrush;

			private Pen borderCheckedSelectedPen;

			private SolidBrush backgroundCheckedSelectedBrush;

			private SolidBrush checkCheckedSelectedBrush;

			private Pen borderUncheckedHoveredSelectedPen;

			private SolidBrush backgroundUncheckedHoveredSelectedBrush;

			private SolidBrush checkUncheckedHoveredSelectedBrush;

			private Pen borderCheckedHoveredSelectedPen;

			private SolidBrush backgroundCheckedHoveredSelectedBrush;

			private SolidBrush checkCheckedHoveredSelectedBrush;

			public Pen BorderUncheckedPen
			{
				get
				{
					return borderUncheckedPen;
				}
				set
				{
					borderUncheckedPen = value;
				}
			}

			public SolidBrush BackgroundUncheckedBrush
			{
				get
				{
					return backgroundUncheckedBrush;
				}
				set
				{
					backgroundUncheckedBrush = value;
				}
			}

			public SolidBrush CheckUncheckedBrush
			{
				get
				{
					return checkUncheckedBrush;
				}
				set
				{
					checkUncheckedBrush = value;
				}
			}

			public Pen BorderCheckedPen
			{
				get
				{
					return borderCheckedPen;
				}
				set
				{
					borderCheckedPen = value;
				}
			}

			public SolidBrush BackgroundCheckedBrush
			{
				get
				{
					return backgroundCheckedBrush;
				}
				set
				{
					backgroundCheckedBrush = value;
				}
			}

			public SolidBrush CheckCheckedBrush
			{
				get
				{
					return checkCheckedBrush;
				}
				set
				{
					checkCheckedBrush = value;
				}
			}

			public Pen BorderUncheckedHoveredPen
			{
				get
				{
					return borderUncheckedHoveredPen;
				}
				set
				{
					borderUncheckedHoveredPen = value;
				}
			}

			public SolidBrush BackgroundUncheckedHoveredBrush
			{
				get
				{
					return backgroundUncheckedHoveredBrush;
				}
				set
				{
					backgroundUncheckedHoveredBrush = value;
				}
			}

			public SolidBrush CheckUncheckedHoveredBrush
			{
				get
				{
					return checkUncheckedHoveredBrush;
				}
				set
				{
					checkUncheckedHoveredBrush = value;
				}
			}

			public Pen BorderCheckedHoveredPen
			{
				get
				{
					return borderCheckedHoveredPen;
				}
				set
				{
					borderCheckedHoveredPen = value;
				}
			}

			public SolidBrush BackgroundCheckedHoveredBrush
			{
				get
				{
					return backgroundCheckedHoveredBrush;
				}
				set
				{
					backgroundCheckedHoveredBrush = value;
				}
			}

			public SolidBrush CheckCheckedHoveredBrush
			{
				get
				{
					return checkCheckedHoveredBrush;
				}
				set
				{
					checkCheckedHoveredBrush = value;
				}
			}

			public Pen BorderUncheckedSelectedPen
			{
				get
				{
					return borderUncheckedSelectedPen;
				}
				set
				{
					borderUncheckedSelectedPen = value;
				}
			}

			public SolidBrush BackgroundUncheckedSelectedBrush
			{
				get
				{
					return backgroundUncheckedSelectedBrush;
				}
				set
				{
					backgroundUncheckedSelectedBrush = value;
				}
			}

			public SolidBrush CheckUncheckedSelectedBrush
			{
				get
				{
					return checkUncheckedSelectedBrush;
				}
				set
				{
					checkUncheckedSelectedBrush = value;
				}
			}

			public Pen BorderCheckedSelectedPen
			{
				get
				{
					return borderCheckedSelectedPen;
				}
				set
				{
					borderCheckedSelectedPen = value;
				}
			}

			public SolidBrush BackgroundCheckedSelectedBrush
			{
				get
				{
					return backgroundCheckedSelectedBrush;
				}
				set
				{
					backgroundCheckedSelectedBrush = value;
				}
			}

			public SolidBrush CheckCheckedSelectedBrush
			{
				get
				{
					return checkCheckedSelectedBrush;
				}
				set
				{
					checkCheckedSelectedBrush = value;
				}
			}

			public Pen BorderUncheckedHoveredSelectedPen
			{
				get
				{
					return borderUncheckedHoveredSelectedPen;
				}
				set
				{
					borderUncheckedHoveredSelectedPen = value;
				}
			}

			public SolidBrush BackgroundUncheckedHoveredSelectedBrush
			{
				get
				{
					return backgroundUncheckedHoveredSelectedBrush;
				}
				set
				{
					backgroundUncheckedHoveredSelectedBrush = value;
				}
			}

			public SolidBrush CheckUncheckedHoveredSelectedBrush
			{
				get
				{
					return checkUncheckedHoveredSelectedBrush;
				}
				set
				{
					checkUncheckedHoveredSelectedBrush = value;
				}
			}

			public Pen BorderCheckedHoveredSelectedPen
			{
				get
				{
					return borderCheckedHoveredSelectedPen;
				}
				set
				{
					borderCheckedHoveredSelectedPen = value;
				}
			}

			public SolidBrush BackgroundCheckedHoveredSelectedBrush
			{
				get
				{
					return backgroundCheckedHoveredSelectedBrush;
				}
				set
				{
					backgroundCheckedHoveredSelectedBrush = value;
				}
			}

			public SolidBrush CheckCheckedHoveredSelectedBrush
			{
				get
				{
					return checkCheckedHoveredSelectedBrush;
				}
				set
				{
					checkCheckedHoveredSelectedBrush = value;
				}
			}

			/// <summary>
			/// Building all 24 objects here means every property is non-null once construction
			/// returns, provided a selected theme can be reached through Application.Instance at
			/// that moment.
			/// </summary>
			public CheckBoxPalette()
			{
				OnThemeChanged();
			}

			/// <summary>
			/// Replaces each pen and brush with a new object made from the current selected theme's
			/// colors, so a reference a caller took earlier keeps the old color. Checked states use
			/// the accent color, its hover variant, or the accent text color when both hovered and
			/// selected. Unchecked states keep the secondary background fill except when selected,
			/// where the accent color fills. Every check brush uses the secondary background color.
			/// </summary>
			public void OnThemeChanged()
			{
				BorderCheckedPen = new Pen(Application.Instance.Themes.SelectedTheme.AccentColor);
				BackgroundCheckedBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.AccentColor);
				CheckCheckedBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.SecondaryBackColor);
				BorderCheckedHoveredPen = new Pen(Application.Instance.Themes.SelectedTheme.AccentHoverColor);
				BackgroundCheckedHoveredBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.AccentHoverColor);
				CheckCheckedHoveredBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.SecondaryBackColor);
				// The plain unchecked border is the only member drawn from the primary background
				// color.
				BorderUncheckedPen = new Pen(Application.Instance.Themes.SelectedTheme.PrimaryBackColor);
				BackgroundUncheckedBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.SecondaryBackColor);
				CheckUncheckedBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.SecondaryBackColor);
				BorderUncheckedHoveredPen = new Pen(Application.Instance.Themes.SelectedTheme.AccentColor);
				BackgroundUncheckedHoveredBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.SecondaryBackColor);
				CheckUncheckedHoveredBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.SecondaryBackColor);
				BorderCheckedSelectedPen = new Pen(Application.Instance.Themes.SelectedTheme.AccentHoverColor);
				BackgroundCheckedSelectedBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.AccentHoverColor);
				CheckCheckedSelectedBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.SecondaryBackColor);
				BorderCheckedHoveredSelectedPen = new Pen(Application.Instance.Themes.SelectedTheme.AccentTextColor);
				BackgroundCheckedHoveredSelectedBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.AccentTextColor);
				CheckCheckedHoveredSelectedBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.SecondaryBackColor);
				BorderUncheckedSelectedPen = new Pen(Application.Instance.Themes.SelectedTheme.AccentHoverColor);
				BackgroundUncheckedSelectedBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.AccentColor);
				CheckUncheckedSelectedBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.SecondaryBackColor);
				BorderUncheckedHoveredSelectedPen = new Pen(Application.Instance.Themes.SelectedTheme.AccentTextColor);
				BackgroundUncheckedHoveredSelectedBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.AccentColor);
				CheckUncheckedHoveredSelectedBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.SecondaryBackColor);
			}
		}

		/// <summary>
		/// Shorthand with a fixed corner radius of 4, all four corners rounded, no highlight, and
		/// text laid out inside bounds shifted down by textOffsetY; it forwards through the
		/// bool-flag overload with both flags false.
		/// </summary>
		internal static void DrawRoundedRectangle(this Graphics graphics, Rectangle bounds, string text, Font font, Brush fillBrush, Pen borderPen, Color textColor, StringFormat format, int textOffsetY = 2)
		{
			graphics.DrawRoundedRectangle(bounds, 4, text, fillBrush, textColor, borderPen, false, format, font, false, false, textOffsetY);
		}

		/// <summary>
		/// Draws text twice: first the shadow one pixel off the bounds, then the text at the
		/// original bounds on top of it. Example with bounds.Y = 10: direction Down puts the shadow
		/// at Y 11 and the text at Y 10, and any other direction puts the shadow at Y 9. Either
		/// brush may be null to skip that pass, and nothing is drawn when text is null or empty.
		/// </summary>
		internal static void DrawShadowedString(this Graphics graphics, string text, Font font, Brush textBrush, Brush shadowBrush, Rectangle bounds, StringFormat format = null, TextShadowDirection direction = TextShadowDirection.Themed)
		{
			Point point = default(Point);
			// The enum's zero value is treated as Down, so only an explicit non-zero direction
			// other than Down moves the shadow upward.
			if (direction == default(TextShadowDirection))
			{
				direction = TextShadowDirection.Down;
			}
			// bounds is a by-value copy of the caller's struct, so shifting it here does not move
			// the caller's rectangle.
			point = new Point(bounds.Location.X, bounds.Location.Y + ((direction != TextShadowDirection.Down) ? (-1) : 1));
			bounds.Location = point;
			if (shadowBrush != null && !string.IsNullOrEmpty(text))
			{
				// With no StringFormat the overload without one is used, which lays the text out
				// with default formatting.
				if (format == null)
				{
					graphics.DrawString(text, font, shadowBrush, bounds);
				}
				else
				{
					graphics.DrawString(text, font, shadowBrush, bounds, format);
				}
			}
			if (textBrush != null && !string.IsNullOrEmpty(text))
			{
				// Undoes the shadow offset and restores the original Y; this is needed even when
				// the shadow pass was skipped, because the shift above is unconditional.
				point = new Point(bounds.Location.X, bounds.Location.Y - ((direction != TextShadowDirection.Down) ? (-1) : 1));
				bounds.Location = point;
				if (format == null)
				{
					graphics.DrawString(text, font, textBrush, bounds);
				}
				else
				{
					graphics.DrawString(text, font, textBrush, bounds, format);
				}
			}
		}

		/// <summary>
		/// Builds one closed path clockwise from the top-left corner, adding an arc for each corner
		/// named in roundedEdges and a square corner otherwise, then fills it, strokes it,
		/// optionally adds a white highlight, and draws text. The fill comes before the border so
		/// the border stays visible over the fill's edge. Text is drawn only when format is
		/// non-null and text is non-empty, so a null format suppresses text entirely.
		/// </summary>
		public static void DrawRoundedRectangle(this Graphics graphics, Rectangle bounds, int radius, string text, Brush fillBrush, Color textColor, Pen borderPen, bool drawHighlight, StringFormat format, Font font, RectangleEdgeFilter roundedEdges, Point textLocation, int textOffsetY = 2, int textOffsetX = 0)
		{
			// A zero width or height returns before any path is built; negative sizes are not
			// checked here.
			if (bounds.Width == 0 || bounds.Height == 0)
			{
				return;
			}
			GraphicsPath graphicsPath = new GraphicsPath();
			// width is the side of the corner box, twice the radius; for radius 4 the box is 8 by
			// 8 and starts at the top-left of bounds.
			float width = radius * 2f;
			SizeF size = new SizeF(width, width);
			RectangleF corner = new RectangleF(bounds.Location, size);
			if (roundedEdges.HasFlag(RectangleEdgeFilter.TopLeft))
			{
				// Rounded corners use an arc box of radius by radius at the corner with a 100
				// degree sweep starting from 180, 270, 0 or 90 degrees, while square corners use
				// the 2-radius corner box. GraphicsPath joins each new segment to the previous end
				// point, so the straight edges between corners come from those joins.
				graphicsPath.AddArc(bounds.X, bounds.Y, radius, radius, 180f, 100f);
			}
			else
			{
				// Square top-left corner: with bounds at (0,0) and radius 4, the lines run from
				// (0,8) up to (0,0) and then right to (8,0).
				graphicsPath.AddLine(corner.Left, corner.Top + corner.Height, corner.Left, corner.Top);
				graphicsPath.AddLine(corner.Left, corner.Top, corner.Left + corner.Width, corner.Top);
			}
			// The corner box is moved right, then down, then back left, so each square-corner
			// branch draws its two lines inside the box of the corner being built; the order of
			// these moves must match the clockwise order of the corners.
			corner.X = bounds.Right - width;
			if (roundedEdges.HasFlag(RectangleEdgeFilter.TopRight))
			{
				graphicsPath.AddArc(bounds.Right - radius, bounds.Y, radius, radius, 270f, 100f);
			}
			else
			{
				graphicsPath.AddLine(corner.Left, corner.Top, corner.Left + corner.Width, corner.Top);
				graphicsPath.AddLine(corner.Left + corner.Width, corner.Top + corner.Height, corner.Left + corner.Width, corner.Top);
			}
			corner.Y = bounds.Bottom - width;
			if (roundedEdges.HasFlag(RectangleEdgeFilter.BottomRight))
			{
				graphicsPath.AddArc(bounds.Right - radius, bounds.Bottom - radius, radius, radius, 0f, 100f);
			}
			else
			{
				graphicsPath.AddLine(corner.Left + corner.Width, corner.Top, corner.Left + corner.Width, corner.Top + corner.Height);
				graphicsPath.AddLine(corner.Left, corner.Top + corner.Height, corner.Left + corner.Width, corner.Top + corner.Height);
			}
			corner.X = bounds.Left;
			if (roundedEdges.HasFlag(RectangleEdgeFilter.BottomLeft))
			{
				graphicsPath.AddArc(bounds.X, bounds.Bottom - radius, radius, radius, 90f, 100f);
			}
			else
			{
				graphicsPath.AddLine(corner.Left + corner.Width, corner.Top + corner.Height, corner.Left, corner.Top + corner.Height);
				graphicsPath.AddLine(corner.Left, corner.Top + corner.Height, corner.Left, corner.Top);
			}
			// Closing the figure joins the bottom-left corner back to the top-left start point,
			// which gives the left edge.
			graphicsPath.CloseFigure();
			if (fillBrush != null)
			{
				graphics.FillPath(fillBrush, graphicsPath);
			}
			if (borderPen != null)
			{
				graphics.DrawPath(borderPen, graphicsPath);
			}
			// The highlight is a one-pixel white line along the inner bottom and right edges, each
			// shortened by half the radius at both ends, plus an arc at the bottom-right corner;
			// it uses the fixed white pen regardless of the theme.
			if (drawHighlight)
			{
				graphics.DrawLine(Pens.White, bounds.Left + radius / 2, bounds.Bottom - 1, bounds.Right - radius / 2, bounds.Bottom - 1);
				graphics.DrawLine(Pens.White, bounds.Right - 1, bounds.Y + radius / 2, bounds.Right - 1, bounds.Bottom - radius / 2);
				graphics.DrawArc(Pens.White, bounds.Right - radius - 1, bounds.Bottom - radius - 1, radius, radius, 0, 100);
			}
			if (format != null && !string.IsNullOrEmpty(text))
			{
				// These offsets change only the local copy of bounds, so they affect just the text
				// rectangle here.
				bounds.X += textOffsetX;
				bounds.Y += textOffsetY;
				// Point.Empty, which is (0,0), selects layout inside the offset bounds; any other
				// textLocation draws at that point, where textOffsetX and textOffsetY have no
				// effect.
				if (textLocation == Point.Empty)
				{
					graphics.DrawString(text, font, new SolidBrush(textColor), bounds, format);
				}
				else
				{
					graphics.DrawString(text, font, new SolidBrush(textColor), textLocation, format);
				}
			}
		}

		/// <summary>
		/// Same as the flag overload but fills with a vertical linear gradient, from
		/// gradientStartColor at the top of bounds to gradientEndColor at the bottom. The size
		/// check comes first so that no gradient brush is built for an empty rectangle.
		/// </summary>
		internal static void DrawRoundedRectangle(this Graphics graphics, Rectangle bounds, int radius, string text, Color gradientStartColor, Color gradientEndColor, Color textColor, Pen borderPen, bool drawHighlight, StringFormat format, Font font, bool rightCornersOnly, bool leftCornersOnly)
		{
			if (bounds.Width == 0 || bounds.Height == 0)
			{
				return;
			}
			LinearGradientBrush linearGradientBrush = new LinearGradientBrush(bounds, gradientStartColor, gradientEndColor, 90f);
			DrawRoundedRectangle(graphics, bounds, radius, text, linearGradientBrush, textColor, borderPen, drawHighlight, format, font, rightCornersOnly, leftCornersOnly);
		}

		/// <summary>
		/// Turns the two flags into a RectangleEdgeFilter: neither flag gives all corners,
		/// rightCornersOnly gives the two right corners, and leftCornersOnly gives the two left
		/// ones. If both are true the left flag wins, because it is applied last. Text is laid out
		/// in bounds, since Point.Empty is passed as the location.
		/// </summary>
		internal static void DrawRoundedRectangle(this Graphics graphics, Rectangle bounds, int radius, string text, Brush fillBrush, Color textColor, Pen borderPen, bool drawHighlight, StringFormat format, Font font, bool rightCornersOnly, bool leftCornersOnly, int textOffsetY = 2)
		{
			RectangleEdgeFilter roundedEdges = RectangleEdgeFilter.All;
			if (rightCornersOnly)
			{
				roundedEdges = (RectangleEdgeFilter.TopRight | RectangleEdgeFilter.BottomRight);
			}
			if (leftCornersOnly)
			{
				roundedEdges = (RectangleEdgeFilter.TopLeft | RectangleEdgeFilter.BottomLeft);
			}
			DrawRoundedRectangle(graphics, bounds, radius, text, fillBrush, textColor, borderPen, drawHighlight, format, font, roundedEdges, Point.Empty, textOffsetY);
		}

		/// <summary>
		/// Chooses the border, background and check colors from the palette by state first, then by
		/// selection, then by hover, and draws a box with a corner radius of 2.
		/// </summary>
		internal static void DrawCheckBox(this Graphics graphics, Rectangle bounds, CheckState state, bool selected, bool hovered, CheckBoxPalette palette)
		{
			// These starting values apply only if state is none of Checked, Indeterminate or
			// Unchecked, for example a value cast from an out-of-range integer.
			Pen borderPen = palette.BorderCheckedSelectedPen;
			SolidBrush backgroundBrush = palette.BackgroundCheckedSelectedBrush;
			SolidBrush checkBrush = palette.CheckCheckedSelectedBrush;
			switch (state)
			{
			case CheckState.Checked:
				if (selected)
				{
					if (hovered)
					{
						borderPen = palette.BorderCheckedHoveredSelectedPen;
						backgroundBrush = palette.BackgroundCheckedHoveredSelectedBrush;
						checkBrush = palette.CheckCheckedHoveredSelectedBrush;
					}
					else
					{
						borderPen = palette.BorderCheckedSelectedPen;
						backgroundBrush = palette.BackgroundCheckedSelectedBrush;
						checkBrush = palette.CheckCheckedSelectedBrush;
					}
				}
				else if (hovered)
				{
					borderPen = palette.BorderCheckedHoveredPen;
					backgroundBrush = palette.BackgroundCheckedHoveredBrush;
					checkBrush = palette.CheckCheckedHoveredBrush;
				}
				else
				{
					borderPen = palette.BorderCheckedPen;
					backgroundBrush = palette.BackgroundCheckedBrush;
					checkBrush = palette.CheckCheckedBrush;
				}
				break;
			// Indeterminate shares every branch with Unchecked, so it looks identical to an
			// unchecked box.
			case CheckState.Indeterminate:
			case CheckState.Unchecked:
				if (selected)
				{
					if (hovered)
					{
						borderPen = palette.BorderUncheckedHoveredSelectedPen;
						backgroundBrush = palette.BackgroundUncheckedHoveredSelectedBrush;
						checkBrush = palette.CheckUncheckedHoveredSelectedBrush;
					}
					else
					{
						borderPen = palette.BorderUncheckedSelectedPen;
						backgroundBrush = palette.BackgroundUncheckedSelectedBrush;
						checkBrush = palette.CheckUncheckedSelectedBrush;
					}
				}
				else if (hovered)
				{
					borderPen = palette.BorderUncheckedHoveredPen;
					backgroundBrush = palette.BackgroundUncheckedHoveredBrush;
					checkBrush = palette.CheckUncheckedHoveredBrush;
				}
				else
				{
					borderPen = palette.BorderUncheckedPen;
					backgroundBrush = palette.BackgroundUncheckedBrush;
					checkBrush = palette.CheckUncheckedBrush;
				}
				break;
			}
			// Passing a null format and empty text means the rounded-rectangle routine draws no
			// text, so the textColor and font arguments are not used here.
			graphics.DrawRoundedRectangle(bounds, 2, string.Empty, backgroundBrush, default(Color), borderPen, false, null, null, false, false);
			// Only Checked draws a mark over the box, using the icons font and the check brush
			// chosen above, placed 4 pixels left of the box's X at its top edge; Unchecked and
			// Indeterminate show the box alone.
			switch (state)
			{
			case CheckState.Checked:
				graphics.DrawString(g.qf.냎넄(), Resources.Fonts.IconsFont12, checkBrush, bounds.X - 4, bounds.Y);
				break;
			}
		}
	}
}
