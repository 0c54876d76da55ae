/*
 * Draws a list of plates in the top-left corner of a chart window and handles pointer input over
 * them. Draw places a collapse button, then stacks plates vertically or in rows that wrap at the
 * right edge, and cuts the list off with a count label once the next plate would pass the bottom
 * edge. A row of visibility, settings and remove buttons is drawn over the hovered plate.
 * OnMouseMove stores hover state that OnMouseDown, GetTooltip and GetContextMenu read afterwards.
 * Pens, brushes and fonts exist only after OnThemeChanged, which must run before Draw or Dispose.
 * Subclasses supply the actions behind the buttons and the plate visibility.
 */
#nullable disable
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using PlateButtons;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.PresentationLayer.Plugins;
using static TradingPlatform.PresentationLayer.Plugins.Resources;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using g;

namespace PlateRendering;

internal abstract class ChartPlatesRendererBase<T> : IThemeChanged, IDisposable where T : PlateBase
{
	private const int MoreLabelWidth = 55;

	protected readonly Chart chart;

	/// <summary>
	/// Set by OnMouseMove and cleared by ClearHover; the three button handlers act on this plate.
	/// </summary>
	protected T hoveredPlate;

	// The names the panels (IndicatorPlatesPanel, OverlayPlatesPanel) read the hovered plate and the chart under.
	protected T 낒냡냭 => hoveredPlate;

	protected Chart 낒냡낤 => chart;

	private readonly StringFormat centerFormat;

	private readonly StringFormat leftFormat;

	/// <summary>
	/// Written during Draw and read by OnMouseMove to decide whether to hit-test the count label.
	/// </summary>
	private bool hasHiddenPlates;

	private bool isMoreLabelHovered;

	private Rectangle moreLabelRect;

	private bool isCollapseButtonHovered;

	private Rectangle collapseButtonRect;

	protected readonly PlateButtonsPanel buttonsPanel;

	private Font font;

	private Font italicFont;

	/// <summary>
	/// These stay null until OnThemeChanged creates them.
	/// </summary>
	private Pen secondaryBackPen;

	private Pen middleBackPen;

	private Pen primaryBackPen;

	private Pen accentPen;

	private Brush primaryTextBrush;

	private Brush activeTextBrush;

	private Brush secondaryTextBrush;

	private Brush accentTextBrush;

	private PlateButton visibilityButton;

	private PlateButton settingsButton;

	private PlateButton removeButton;

	private int topY;

	private int bottomY;

	private bool isCollapsed;

	private ChartPlateRendererAlignmentMode alignmentMode;

	private List<T> plates;

	protected abstract string CollapseButtonGlyph { get; }

	/// <summary>
	/// This is read in the base constructor and in Init, before any derived constructor body runs.
	/// Overrides must not depend on state that derived constructors set.
	/// </summary>
	protected virtual int PlateHeight => 20;

	protected bool IsCollapseButtonHovered
	{
		get
		{
			return isCollapseButtonHovered;
		}
		private set
		{
			isCollapseButtonHovered = value;
		}
	}

	internal int TopY
	{
		get
		{
			return topY;
		}
		private set
		{
			topY = value;
		}
	}

	internal int BottomY
	{
		get
		{
			return bottomY;
		}
		private set
		{
			bottomY = value;
		}
	}

	internal bool IsCollapsed
	{
		get
		{
			return isCollapsed;
		}
		set
		{
			isCollapsed = value;
		}
	}

	internal ChartPlateRendererAlignmentMode AlignmentMode
	{
		get
		{
			return alignmentMode;
		}
		set
		{
			alignmentMode = value;
		}
	}

	internal List<T> Plates
	{
		get
		{
			return plates;
		}
		private set
		{
			plates = value;
		}
	}

	internal bool HasItems => Plates.Count != 0;

	internal bool HasHoveredPlate => hoveredPlate != null;

	internal int RequiredMinHeight
	{
		get
		{
			// An expanded vertical or wrapping list reserves two rows, which is 40 pixels with the
			// default height. A collapsed list or horizontal mode reserves one row.
			if (!IsCollapsed && AlignmentMode != ChartPlateRendererAlignmentMode.Horizontal)
			{
				return PlateHeight * 2;
			}
			return PlateHeight;
		}
	}

	public event Action MoreClicked;

	protected ChartPlatesRendererBase(Chart chart)
	{
		this.chart = chart;
		buttonsPanel = new PlateButtonsPanel();
		AlignmentMode = ChartPlateRendererAlignmentMode.Vertical;
		IsCollapsed = false;
		collapseButtonRect.Width = PlateHeight;
		collapseButtonRect.Height = PlateHeight;
		moreLabelRect.Height = PlateHeight;
		moreLabelRect.Width = MoreLabelWidth;
		centerFormat = new StringFormat
		{
			Alignment = StringAlignment.Center,
			LineAlignment = StringAlignment.Center
		};
		leftFormat = new StringFormat
		{
			Alignment = StringAlignment.Near,
			LineAlignment = StringAlignment.Center
		};
		Plates = new List<T>();
		// Init is virtual and runs from the constructor. The buttons are added to the panel in
		// order, and that order becomes their left-to-right order on screen.
		Init();
	}

	internal virtual void Init()
	{
		// The glyph is left empty here; Draw sets it for each hovered plate according to its
		// visibility.
		visibilityButton = new PlateButton(string.Empty)
		{
			Height = PlateHeight,
			Font = Resources.Fonts.IconsFont10
		};
		buttonsPanel.Add(visibilityButton);
		visibilityButton.Click += OnVisibilityButtonClick;
		settingsButton = new PlateButton(qf.냬낒())
		{
			Height = PlateHeight,
			Font = Resources.Fonts.IconsFont10
		};
		buttonsPanel.Add(settingsButton);
		settingsButton.Click += OnSettingsButtonClick;
		removeButton = new PlateButton(qf.냬낭())
		{
			Height = PlateHeight,
			Font = Resources.Fonts.IconsFont10
		};
		buttonsPanel.Add(removeButton);
		removeButton.Click += OnRemoveButtonClick;
	}

	internal void Draw(Graphics graphics, ChartWindow window, int top, int right, int bottom, ChartCashItemSeries series, Point mousePoint)
	{
		collapseButtonRect.X = window.PaddingLeft + 5;
		// Windows other than the main one get the button 4 pixels lower.
		collapseButtonRect.Y = (window.IsMainWindow ? top : (top + 4));
		if (IsCollapseButtonHovered)
		{
			graphics.FillRectangle(accentPen.Brush, collapseButtonRect);
			// When hovered, the button shows a glyph chosen by the collapsed state. Otherwise it
			// shows the subclass glyph in a larger icon font.
			graphics.DrawString(IsCollapsed ? qf.냬냶() : qf.냬넌(), Resources.Fonts.IconsFont10, primaryTextBrush, collapseButtonRect, centerFormat);
		}
		else
		{
			graphics.FillRectangle(middleBackPen.Brush, collapseButtonRect);
			graphics.DrawString(CollapseButtonGlyph, Resources.Fonts.ChartIconsFont12, primaryTextBrush, collapseButtonRect, centerFormat);
		}
		TopY = collapseButtonRect.Top;
		BottomY = collapseButtonRect.Bottom;
		int platesLeft = collapseButtonRect.Right;
		int visibleCount = 0;
		// Each iteration positions the next plate, and the first plate is placed directly, so
		// every plate has its rectangle before it is drawn. When collapsed, the loop only counts
		// visible plates and never breaks, so the count covers every plate.
		for (int i = 0; i < Plates.Count; i++)
		{
			T plate = Plates[i];
			bool isVisible = IsPlateVisible(plate);
			if (isVisible)
			{
				visibleCount++;
			}
			if (IsCollapsed)
			{
				continue;
			}
			if (i == 0)
			{
				plate.clientRectangle = new Rectangle(platesLeft, collapseButtonRect.Y, plate.Width, PlateHeight);
			}
			bool drawPlate = true;
			bool hasHidden = false;
			if (i != Plates.Count - 1)
			{
				T nextPlate = Plates[i + 1];
				int y;
				int x;
				// Vertical mode puts the next plate under the current one at the left edge.
				// Horizontal mode puts it to the right and wraps to a new row when it would pass
				// right. For example, with a plate ending at x=125, a next width of 80 and
				// right=180, the total of 205 wraps the plate to the row below.
				if (AlignmentMode == ChartPlateRendererAlignmentMode.Vertical || plate.clientRectangle.Right + nextPlate.Width > right)
				{
					x = platesLeft;
					y = plate.clientRectangle.Y + PlateHeight;
				}
				else
				{
					x = plate.clientRectangle.Right;
					y = plate.clientRectangle.Y;
				}
				Rectangle nextRectangle = new Rectangle(x, y, nextPlate.Width, PlateHeight);
				// The next plate would end below bottom, so it and every later plate get empty
				// rectangles. Empty rectangles make the hit test in OnMouseMove miss them.
				if (bottom < nextRectangle.Bottom)
				{
					hasHidden = true;
					for (int j = i + 1; j < Plates.Count; j++)
					{
						Plates[j].clientRectangle = Rectangle.Empty;
					}
					if (AlignmentMode == ChartPlateRendererAlignmentMode.Horizontal)
					{
						moreLabelRect.X = plate.clientRectangle.Right;
						moreLabelRect.Y = plate.clientRectangle.Y;
					}
					else
					{
						// Here the label takes the next plate's rectangle position and height, so
						// its bottom also passes bottom. The test below therefore succeeds
						// whenever i is not 0.
						moreLabelRect.Location = nextRectangle.Location;
					}
					// If the label does not fit, it replaces the current plate, except for the
					// first plate, which stays drawn even if the label overflows.
					if (i != 0 && ((AlignmentMode == ChartPlateRendererAlignmentMode.Horizontal && moreLabelRect.Right > right) || (AlignmentMode == ChartPlateRendererAlignmentMode.Vertical && moreLabelRect.Bottom > bottom)))
					{
						moreLabelRect.Location = plate.clientRectangle.Location;
						drawPlate = false;
						plate.clientRectangle = Rectangle.Empty;
					}
				}
				else
				{
					nextPlate.clientRectangle = nextRectangle;
				}
			}
			if (drawPlate)
			{
				DrawPlate(graphics, window, GetPlatePen(plate), GetPlateTextBrush(plate), plate, series, mousePoint);
				// The buttons are drawn after the plate, starting at its top-left corner, so they
				// cover the plate's left part.
				if (plate.Hover)
				{
					visibilityButton.Glyph = (isVisible ? qf.냬낰() : qf.냬냎());
					buttonsPanel.Draw(graphics, plate.clientRectangle.X, plate.clientRectangle.Y, accentPen.Brush, primaryBackPen.Brush, activeTextBrush);
				}
				// BottomY follows the lowest item drawn so far.
				BottomY = plate.clientRectangle.Bottom;
			}
			hasHiddenPlates = hasHidden;
			if (hasHiddenPlates)
			{
				graphics.FillRectangle(secondaryBackPen.Brush, moreLabelRect);
				// The count includes the current plate only when the label replaced it. With 6
				// plates and the overflow found at i=3, the label shows 3 if plate 3 was replaced
				// and 2 if it was drawn.
				graphics.DrawString($"{Plates.Count - i - (drawPlate ? 1 : 0)}" + qf.냬낣(), italicFont, isMoreLabelHovered ? activeTextBrush : accentTextBrush, moreLabelRect, leftFormat);
				BottomY = moreLabelRect.Bottom;
				break;
			}
		}
		if (!IsCollapsed)
		{
			return;
		}
		// The collapsed summary shows the visible count and the total count, with 10 pixels of
		// padding added to the measured text width.
		string text = $"{visibleCount}" + qf.냎냮() + $"{Plates.Count}";
		float width = graphics.MeasureString(text, font).Width;
		RectangleF textRectangle = new RectangleF(collapseButtonRect.Right, collapseButtonRect.Y, width + 10f, PlateHeight);
		graphics.FillRectangle(middleBackPen.Brush, textRectangle);
		graphics.DrawString(text, font, primaryTextBrush, textRectangle, centerFormat);
	}

	internal virtual void DrawPlate(Graphics graphics, ChartWindow window, Pen pen, Brush textBrush, T plate, ChartCashItemSeries series, Point mousePoint)
	{
		// Point.Empty for mousePoint means there is no pointer position, so the plate gets the
		// last bar or the synchronized bar.
		int barIndex = GetBarIndex(window, series, mousePoint);
		plate.Draw(graphics, window, pen, textBrush as SolidBrush, series, barIndex, Rectangle.Empty, mousePoint);
	}

	internal void SetPlates(IEnumerable<T> items)
	{
		// A new list is made, so later changes to the source sequence do not affect the plates.
		Plates = new List<T>(items);
	}

	public virtual void OnThemeChanged()
	{
		font = new Font(qf.낒넏(), 10f, GraphicsUnit.Point);
		italicFont = new Font(qf.낒넏(), 10f, FontStyle.Italic, GraphicsUnit.Point);
		// An alpha of 153 out of 255 makes this background partly transparent.
		secondaryBackPen = new Pen(Color.FromArgb(153, Application.Instance.Themes.SelectedTheme.SecondaryBackColor));
		middleBackPen = new Pen(Application.Instance.Themes.SelectedTheme.MiddleBackColor);
		primaryBackPen = new Pen(Application.Instance.Themes.SelectedTheme.PrimaryBackColor);
		accentPen = new Pen(Application.Instance.Themes.SelectedTheme.AccentColor);
		accentTextBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.AccentTextColor);
		primaryTextBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.PrimaryTextColor);
		activeTextBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.ActiveTextColor);
		secondaryTextBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.SecondaryTextColor);
		// Plates that implement IThemeChanged refresh their own theme resources.
		foreach (T plate in Plates)
		{
			if (plate is IThemeChanged themeChanged)
			{
				themeChanged.OnThemeChanged();
			}
		}
	}

	public void Dispose()
	{
		// Dispose needs OnThemeChanged to have run; otherwise these fields are null.
		Plates.Clear();
		font.Dispose();
		secondaryBackPen.Dispose();
		primaryBackPen.Dispose();
		accentPen.Dispose();
		primaryTextBrush.Dispose();
		activeTextBrush.Dispose();
		secondaryTextBrush.Dispose();
		centerFormat.Dispose();
		italicFont.Dispose();
		middleBackPen.Dispose();
		accentTextBrush.Dispose();
		leftFormat.Dispose();
	}

	internal bool OnMouseMove(ChartMouseNativeEventArgs args)
	{
		if (!HasItems)
		{
			return false;
		}
		// The collapse button's hover flag is updated before the collapsed check, so the button
		// can still be clicked to expand the list.
		IsCollapseButtonHovered = collapseButtonRect.Contains(args.Location);
		if (IsCollapsed)
		{
			return false;
		}
		T plate = Plates.FirstOrDefault((T item) => item.clientRectangle.Contains(args.Location));
		// The button row can extend past a narrow plate. Pointing at the row keeps the hovered
		// plate instead of clearing it.
		if (plate == null && HasHoveredPlate && buttonsPanel.Contains(args.Location))
		{
			plate = hoveredPlate;
		}
		else if (plate != hoveredPlate)
		{
			ClearHover();
		}
		if (plate != null)
		{
			plate.Hover = true;
			hoveredPlate = plate;
			buttonsPanel.UpdateHover(args);
			isMoreLabelHovered = false;
		}
		else if (hasHiddenPlates)
		{
			// The count label is tested only when no plate is under the pointer.
			isMoreLabelHovered = moreLabelRect.Contains(args.Location);
		}
		return plate != null;
	}

	/// <summary>
	/// The pointer position is not tested again here; the flags from the last OnMouseMove decide
	/// the action. The order of priority is collapse button, count label, plate buttons, then the
	/// plate itself.
	/// </summary>
	internal bool OnMouseDown(ChartMouseNativeEventArgs args)
	{
		if (!HasItems)
		{
			return false;
		}
		if (IsCollapseButtonHovered)
		{
			IsCollapsed = !IsCollapsed;
			return true;
		}
		if (isMoreLabelHovered)
		{
			RaiseMoreClicked();
			return true;
		}
		if (HasHoveredPlate)
		{
			if (!buttonsPanel.HandleClick(args))
			{
				// A press on the plate outside its buttons goes to OnPlateClick without arguments.
				OnPlateClick(hoveredPlate, null);
			}
			return true;
		}
		return false;
	}

	internal void ClearHover()
	{
		if (HasHoveredPlate)
		{
			hoveredPlate.Hover = false;
			hoveredPlate = null;
			buttonsPanel.ResetHover();
		}
	}

	internal string GetTooltip()
	{
		if (!HasHoveredPlate)
		{
			return null;
		}
		// Only the visibility and remove buttons have tooltips; the settings button returns null.
		if (visibilityButton.IsHovered)
		{
			return loc._(qf.냬냯(), null, qf.냬냬());
		}
		if (removeButton.IsHovered)
		{
			return loc._(qf.낭넎(), null, qf.냬냬());
		}
		return null;
	}

	internal NativeContextMenu GetContextMenu(NativeMouseEventArgs args, ChartBase chartBase)
	{
		if (!HasHoveredPlate || IsCollapsed)
		{
			return null;
		}
		return CreateContextMenu(args, chartBase);
	}

	protected virtual NativeContextMenu CreateContextMenu(NativeMouseEventArgs args, ChartBase chartBase)
	{
		return null;
	}

	protected virtual void Remove(T plate)
	{
	}

	protected virtual void ToggleVisibility(T plate)
	{
	}

	/// <summary>
	/// The base class treats every plate as hidden. This choice affects the text brush, the
	/// visibility glyph and the collapsed count.
	/// </summary>
	protected virtual bool IsPlateVisible(T plate)
	{
		return false;
	}

	protected virtual void OpenSettings(T plate)
	{
	}

	protected virtual void OnPlateClick(T plate, object args = null)
	{
	}

	protected void RaiseMoreClicked()
	{
		MoreClicked?.Invoke();
	}

	private int GetBarIndex(ChartWindow window, ChartCashItemSeries series, Point mousePoint)
	{
		// Without a series the index is -1. Otherwise it defaults to the last bar. If a pointer
		// point is given, the pointer's X is converted to data X, then to a bar index, and then to
		// an exact series index.
		if (series == null)
		{
			return -1;
		}
		int index = series.CashItem.historicalData.Count - 1;
		if (mousePoint != Point.Empty)
		{
			long dataX = (long)window.PointsConverter.GetDataX(mousePoint.X);
			double barIndex = window.PointsConverter.GetBarIndex(dataX);
			index = series.GetIndex((int)barIndex, ChartCashItemSeriesGetIndexType.Exactly);
		}
		// When the pointer is outside this chart and time-ordered crosshair synchronization
		// applies to it, the synchronized time sets the index instead.
		if (!chart.MouseIn && ChartCrossHairSynchronizer.Instance.IsAppliedToChart(chart, out var orderedByTime, out var _) && orderedByTime)
		{
			index = (int)window.PointsConverter.GetBarIndex(ChartCrossHairSynchronizer.Instance.Time);
		}
		return index;
	}

	private Pen GetPlatePen(T plate)
	{
		// With no plate hovered, every plate gets the semi-transparent background. Otherwise the
		// hovered plate gets the primary background and the others get the middle one.
		if (!HasHoveredPlate)
		{
			return secondaryBackPen;
		}
		if (!plate.Hover)
		{
			return middleBackPen;
		}
		return primaryBackPen;
	}

	private Brush GetPlateTextBrush(T plate)
	{
		// Hover takes priority over the hidden style.
		if (plate.Hover)
		{
			return activeTextBrush;
		}
		if (!IsPlateVisible(plate))
		{
			return secondaryTextBrush;
		}
		return primaryTextBrush;
	}

	private void OnVisibilityButtonClick()
	{
		// The button handlers fire only through OnMouseDown when a plate is hovered, so
		// hoveredPlate is set at that point.
		ToggleVisibility(hoveredPlate);
	}

	private void OnSettingsButtonClick()
	{
		OpenSettings(hoveredPlate);
	}

	private void OnRemoveButtonClick()
	{
		Remove(hoveredPlate);
	}
}
