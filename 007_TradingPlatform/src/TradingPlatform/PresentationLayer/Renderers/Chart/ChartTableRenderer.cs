/*
 * Draws a table docked at the chart's bottom in which each visible column setting becomes one row,
 * with its header text painted in the scale strip to the right of the client area.
 * CollectVisibleColumns snapshots the visible entries of ColumnsSettings into VisibleColumns,
 * which both DrawTableHeaders and DrawHover read, so it has to run after settings change for
 * drawing to reflect them. ThemeChanged recolours the shared brushes and pens in place and sets
 * the font. DrawHover and GetRowIndex both split the table height plus two border pixels evenly
 * among the rows, so the hover lines match the row hit-testing.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
	using System;
	using System.Collections.Generic;
	using System.Drawing;
	using System.Drawing.Drawing2D;

	using TradingPlatform.BusinessLayer;
	using TradingPlatform.PresentationLayer.Plugins;
	using static TradingPlatform.PresentationLayer.Plugins.Resources;

	public abstract class ChartTableRenderer<TField> : VolumeAnalysisBaseRenderer, IChartDockableRenderer, ILifeless
	{
		protected const string ELLIPSIS = "...";
		/// <summary>
		/// The brushes and pens start with an empty colour and get real colours in ThemeChanged;
		/// the colour properties below change them in place rather than replacing the objects.
		/// </summary>
		protected readonly SolidBrush fontBrush = new(Color.Empty);
		protected readonly Pen gridPen = Utils.ProcessPen(Color.Empty);
		private readonly Pen hoverRowPen = Utils.ProcessPen(Color.Empty);

		private readonly SolidBrush headerFontBrush = new(Color.Empty);
		private readonly SolidBrush headerFontHoverBrush = new(Color.Empty);
		private readonly SolidBrush headerBackBrush = new(Color.Empty);
		protected readonly SolidBrush defaultCellBrush = new(Color.Empty);

		protected Font Font;
		protected StringFormat cellStringFormat;
		private NativeAlignment cellTextAligment = NativeAlignment.Right;

		protected float lastTextHeight;
		protected Rectangle lastRectForCallingContextMenu;

		private IDictionary<TField, ChartBarStatisticRendererColumnSettings> columnsSettings;

		private bool isAlive = true;
		private Rectangle rectangle;

		protected Color FontColor
		{
			get => this.fontBrush.Color;
			set => this.fontBrush.Color = value;
		}

		protected Color GridColor
		{
			get => this.gridPen.Color;
			set => this.gridPen.Color = value;
		}

		protected Color HoverLineColor
		{
			get => this.hoverRowPen.Color;
			set => this.hoverRowPen.Color = value;
		}

		protected Color HeaderFontColor
		{
			get => this.headerFontBrush.Color;
			set => this.headerFontBrush.Color = value;
		}

		protected Color HoveredHeaderFontColor
		{
			get => this.headerFontHoverBrush.Color;
			set => this.headerFontHoverBrush.Color = value;
		}

		protected Color HeaderBackColor
		{
			get => this.headerBackBrush.Color;
			set => this.headerBackBrush.Color = value;
		}

		protected Color DefaultCellColor
		{
			get => this.defaultCellBrush.Color;
			set => this.defaultCellBrush.Color = value;
		}

		/// <summary>
		/// The setter rebuilds cellStringFormat so it always matches the alignment, and the
		/// constructor calls it so the format is never left null.
		/// </summary>
		protected NativeAlignment CellTextAligment
		{
			get => this.cellTextAligment;
			set
			{
				this.cellTextAligment = value;
				this.cellStringFormat = Utils.GetStringFormatFromDataGridViewContentAlignment(this.cellTextAligment);
			}
		}

		public IDictionary<TField, ChartBarStatisticRendererColumnSettings> ColumnsSettings
		{
			get => this.columnsSettings;
			set => this.columnsSettings = value;
		}

		/// <summary>
		/// Starts empty, so drawing before the first collection paints no headers and GetRowIndex
		/// returns -1.
		/// </summary>
		private protected VisibleColumn<TField>[] VisibleColumns { get; private set; } = Array.Empty<VisibleColumn<TField>>();

		protected ChartTableRenderer(Chart chart) : base(chart)
		{
			this.CellTextAligment = NativeAlignment.Right;
		}

		protected void CollectVisibleColumns()
		{
			IDictionary<TField, ChartBarStatisticRendererColumnSettings> columnsSettings = this.ColumnsSettings;

			int visibleCount = CountVisibleColumns();

			// Reuses the existing array when the visible count is unchanged and overwrites its
			// entries in place; the idx bound below keeps writes within the size counted here.
			VisibleColumn<TField>[] visibleColumns = this.VisibleColumns.Length == visibleCount
				? this.VisibleColumns
				: new VisibleColumn<TField>[visibleCount];

			int idx = 0;
			foreach (var pair in columnsSettings)
			{
				if (pair.Value.Visible && idx < visibleColumns.Length)
				{
					visibleColumns[idx++] = new VisibleColumn<TField>(pair.Key, pair.Value);
				}
			}

			this.VisibleColumns = visibleColumns;
		}

		private int CountVisibleColumns()
		{
			int count = 0;

			foreach (var pair in this.ColumnsSettings)
			{
				if (pair.Value.Visible)
				{
					count++;
				}
			}

			return count;
		}

		public override void ThemeChanged(bool applyToTable)
		{
			base.ThemeChanged(applyToTable);

			ITheme theme = Application.Instance.Themes.SelectedTheme;

			this.GridColor = theme.SecondaryBackColor;

			this.FontColor = theme.PrimaryTextColor;

			this.HeaderFontColor = theme.DisabledTextColor;
			this.HeaderBackColor = theme.SecondaryBackColor;

			this.HoveredHeaderFontColor = theme.PrimaryTextColor;
			this.HoverLineColor = theme.SecondaryTextColor;

			this.DefaultCellColor = theme.MiddleBackColor;

			this.Font = Resources.Fonts.TableDefault;
		}

		protected void DrawTableHeaders(Graphics gr, Rectangle clientRect, ChartRendererDrawingAdvancedParams param, float cellHeight)
		{
			var prefWidthScales = param.LayoutInfo.PreferredWidthScales;
			// The context-menu area is the client rectangle widened by the scale strip, recorded
			// on every header draw.
			this.lastRectForCallingContextMenu = new(clientRect.Left, clientRect.Top, clientRect.Width + prefWidthScales, clientRect.Height);

			VisibleColumn<TField>[] visibleColumns = this.VisibleColumns;

			try
			{
				// Clips to the scale strip, one pixel wider and three taller than it, and the
				// finally block resets the clip even if drawing throws.
				gr.SetClip(new RectangleF(clientRect.Right, clientRect.Top, prefWidthScales + 1, clientRect.Height + 3));

				var headerRect = new RectangleF(clientRect.Right + 1, 0, prefWidthScales, cellHeight + 3);
				for (int i = 0; i < visibleColumns.Length; ++i)
				{
					// With cellHeight 20 and top 100, headers start at 100, 120 and 140; each is
					// cellHeight+3 tall, so the next header paints over the overlap.
					headerRect.Y = clientRect.Top + (i * cellHeight);
					DrawHeader(gr, visibleColumns[i].Setting.Text, headerRect, this.headerFontBrush);
				}
			}
			finally
			{
				gr.ResetClip();
			}
		}

		private void DrawHeader(Graphics g, string text, RectangleF area, SolidBrush fontBrush)
		{
			g.FillRectangle(this.headerBackBrush, area.X, area.Y, area.Width, area.Height);
			g.DrawString(text, Font, fontBrush, area, Utils.StringFormatNearCenter);
		}

		protected virtual bool IsHoverAvailable => Visible && chart.MouseIn;

		internal void DrawHover(Graphics gr, ChartRendererDrawingAdvancedParams param)
		{
			var visibleColumns = this.VisibleColumns;

			var area = Rectangle;

			if (!IsHoverAvailable)
			{
				return;
			}

			int rowIdx = GetRowIndex(area, visibleColumns.Length, param.CursorPosition.Y);

			//invalid row
			if (rowIdx < 0)
			{
				return;
			}

			// Uses the same row height as GetRowIndex. For a height of 58 and 3 rows, each row is
			// 20; for row 2 the lines fall at 40 and 60, and 60 is clamped to Bottom+1 = 59.
			var rowHeight = (area.Height + 2f) / visibleColumns.Length;
			var rectFirstY = area.Top + rowIdx * rowHeight;
			var rectSecondY = rectFirstY + rowHeight;

			if (rectSecondY >= area.Bottom + 2)
			{
				rectSecondY = area.Bottom + 1;
			}

			gr.DrawLine(this.hoverRowPen, area.X, rectFirstY, area.Right, rectFirstY);
			gr.DrawLine(this.hoverRowPen, area.X, rectSecondY, area.Right, rectSecondY);

			var prefWidthScales = param.LayoutInfo.PreferredWidthScales;

			bool isLastRow = rowIdx == visibleColumns.Length - 1;

			try
			{
				// The clip for the last row is three pixels taller so its header background
				// reaches the bottom border.
				gr.SetClip(new RectangleF(area.Right, rectFirstY, prefWidthScales + 1, isLastRow ? rowHeight + 3 : rowHeight));

				DrawHeader(gr, visibleColumns[rowIdx].Setting.Text,
						   new RectangleF(area.Right + 1, rectFirstY, prefWidthScales, rowHeight + 3),
						   this.headerFontHoverBrush);
			}
			finally
			{
				gr.ResetClip();
			}
		}

		/// <summary>
		/// Returns -1 when there are no rows, the height is not positive, or the cursor is outside
		/// the rows. For height 58 and 3 rows the row height is 20: y=45 gives row 2, y=60 is
		/// clamped to row 2, and y=61 gives -1.
		/// </summary>
		internal static int GetRowIndex(Rectangle area, int rowsCount, int posY)
		{
			if (rowsCount <= 0 || area.Height <= 0)
			{
				return -1;
			}

			// add borders
			var rowHeight = (area.Height + 2f) / rowsCount;
			var y = posY - area.Top;

			if (y < 0 || y > rowsCount * rowHeight)
			{
				return -1;
			}

			return Math.Min(rowsCount - 1, (int)(y / rowHeight));
		}

		/// <summary>
		/// Returns the widest visible header text plus 5 pixels, rounded up, or 0 when no column is
		/// visible.
		/// </summary>
		public int GetPreferredHederWidth(Graphics gr)
		{
			int max = 0;
			foreach (var pair in ColumnsSettings)
			{
				if (pair.Value.Visible)
				{
					max = Math.Max(max, (int)Math.Ceiling(gr.MeasureString(pair.Value.Text, Font).Width + 5));
				}
			}

			return max;
		}

		/// <summary>
		/// The dictionary indexer fails on an unknown id. Changing visibility does not refresh
		/// VisibleColumns; only CollectVisibleColumns does that.
		/// </summary>
		internal bool GetColumnVisible(TField id) => ColumnsSettings[id].Visible;

		internal virtual void SetColumnVisible(TField id, bool value)
		{
			this.ColumnsSettings[id].Visible = value;
		}

		/// <summary>
		/// With 4 visible rows and lastTextHeight 18.5, this returns 74; a hidden renderer reports
		/// 0.
		/// </summary>
		private int GetPreferredHeight()
		{
			if (!Visible)
			{
				return 0;
			}

			return (int)(CountVisibleColumns() * this.lastTextHeight);
		}

		public override void Dispose()
		{
			// IsAlive turns false before the base cleanup runs.
			IsAlive = false;
			base.Dispose();
		}

		public bool IsAlive
		{
			get => this.isAlive;
			private set => this.isAlive = value;
		}

		public DockStyle Docking
		{
			get => DockStyle.Bottom;
			// Docking is always Bottom, and assignments are ignored.
			set { }
		}

		public Size Size
		{
			// Width is always 0 and only the height is reported; assignments are ignored.
			get => new(0, GetPreferredHeight());
			set { }
		}

		/// <summary>
		/// DrawHover reads this as the table area for hit-testing and drawing the hover lines.
		/// </summary>
		public Rectangle Rectangle
		{
			get => this.rectangle;
			set => this.rectangle = value;
		}
	}

	/// <summary>
	/// Pairs a column key with its settings so the drawing code can read both without looking them
	/// up in the dictionary again.
	/// </summary>
	internal readonly struct VisibleColumn<TField>
	{
		public readonly TField Field;
		public readonly ChartBarStatisticRendererColumnSettings Setting;

		public VisibleColumn(TField field, ChartBarStatisticRendererColumnSettings setting)
		{
			this.Field = field;
			this.Setting = setting;
		}
	}
}
