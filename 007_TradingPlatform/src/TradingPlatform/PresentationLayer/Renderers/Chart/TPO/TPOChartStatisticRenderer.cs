/*
 * Draws a grid of per-profile statistics beneath a TPO chart, with one row per visible statistic
 * and one column per displayed profile, and a strip of row labels to the right. Draw measures the
 * row height and scans the on-screen profiles once to find each statistic's min and max. It then
 * fills each cell with its formatted value and a background whose opacity follows where the value
 * sits in that range. ColumnsSettings is the shared state: its enumeration order sets the row
 * order for drawing, the header, the context menu and the settings list, and its entries hold
 * visibility, labels, sort index and highlight colors. Theme and settings changes push group
 * colors into those entries through ModifyColumnColor, and Localize refreshes the labels.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.Charting.Service;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.Utils;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.VolumeAnalysis;
using TradingPlatform.PresentationLayer.Renderers.Chart.Extensions;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.TPO;

public partial class TPOChartStatisticRenderer : VolumeAnalysisBaseRenderer, IChartDockableRenderer, ILifeless
{
    public const string RENDERER_NAME = "Profiles statistics";

    /// <summary>
    /// Drawn in place of a value whose text is wider than its cell; Draw also measures this text in
    /// the header font to get the line height stored in _rowHeight.
    /// </summary>
    private const string MORE_STRING = "...";

    /// <summary>
    /// The brushes and pens are created once with an empty color and recolored in place through the
    /// color properties below, so ThemeChanged and the settings setter never create new drawing
    /// objects.
    /// </summary>
    private readonly SolidBrush _cellForeColor = new SolidBrush(Color.Empty);
    private readonly SolidBrush _headerForeColor = new SolidBrush(Color.Empty);
    private readonly Pen _gridPen = Utils.ProcessPen(Color.Empty, 1, LineStyle.Solid);
    private readonly Pen _hoverPen = Utils.ProcessPen(Color.Empty, 1, LineStyle.Solid);
    private readonly SolidBrush _headerForeColorHovered = new SolidBrush(Color.Empty);
    private readonly Pen _headerGridPen = Utils.ProcessPen(Color.Empty, 1, LineStyle.Solid);
    private readonly SolidBrush _hederBrush = new SolidBrush(Color.Empty);
    private readonly SolidBrush _cellBackColor = new SolidBrush(Color.Empty);

    /// <summary>
    /// Each color property reads and writes the color of its brush or pen directly, so a change
    /// shows on the next Draw.
    /// </summary>
    private Color FontColor { get => _cellForeColor.Color; set => _cellForeColor.Color = value; }
    private Color GridColor { get => _gridPen.Color; set => _gridPen.Color = value; }
    private Color HoverLineColor { get => _hoverPen.Color; set => _hoverPen.Color = value; }
    private Color HeaderFontColor { get => _headerForeColor.Color; set => _headerForeColor.Color = value; }
    private Color HoveredHeaderFontColor { get => _headerForeColorHovered.Color; set => _headerForeColorHovered.Color = value; }
    private Color HeaderGridColor { get => _headerGridPen.Color; set => _headerGridPen.Color = value; }
    private Color HeaderBackColor { get => _hederBrush.Color; set => _hederBrush.Color = value; }
    private Color DefaultCellColor { get => _cellBackColor.Color; set => _cellBackColor.Color = value; }

    /// <summary>
    /// Highlight colors that ModifyColumnColor pushes into the column groups: this one goes to the
    /// General group, the next to the Volume group and the one after to the Trades group.
    /// </summary>
    private Color _positiveNegitiveColoumnColor;
    private Color _positiveNeutralColoumnColor;
    private Color _negativeNeutralColoumnColor;

    /// <summary>
    /// The Delta group's pair: the first is used for positive values and the second for zero or
    /// negative values, because Delta has negative highlighting on.
    /// </summary>
    private Color _neutralPositiveColoumnColor;
    private Color _neutralNegativeColoumnColor;

    /// <summary>
    /// Used both to draw header labels and cell values and to measure text for row height,
    /// truncation and header width.
    /// </summary>
    private Font _headerFont;

    /// <summary>
    /// Keyed by statistic, and its enumeration order is the row order everywhere, so a reorder is
    /// done by rebuilding the dictionary rather than by changing entries in place.
    /// </summary>
    public IDictionary<TPOChartStatisticRendererItemType, ChartBarStatisticRendererColumnSettings> ColumnsSettings { get; set; }

    /// <summary>
    /// Recounted on every call; it is both the number of table rows and the divisor for row height
    /// in Draw.
    /// </summary>
    int VisibleColumnsCount
    {
        get
        {
           return ColumnsSettings.Count(x => x.Value.Visible);
        }
    }

    /// <summary>
    /// The area last painted, table plus header strip, which GetContextMenu uses to decide whether
    /// a click belongs to this renderer.
    /// </summary>
    private Rectangle _drawedRectangle;

    /// <summary>
    /// Stored as given through Rectangle; Draw and DrawHeader take the table bounds from it.
    /// </summary>
    private Rectangle _rectangle;

    /// <summary>
    /// Line height of the header font, measured in Draw; GetHeight multiplies it by the visible row
    /// count, so the requested height is 0 until the first Draw.
    /// </summary>
    private float _rowHeight;

    /// <summary>
    /// Kept in step with CellTextAligment by its setter; Draw passes it for every cell string.
    /// </summary>
    private StringFormat _cellStringformat;

    private NativeAlignment _cellTextAligment = NativeAlignment.Center;

    /// <summary>
    /// Volume type the labels were last localized for; Draw compares it with the symbol's current
    /// type to decide whether to call Localize again.
    /// </summary>
    private SymbolVolumeType _symbolVolumeType;

    private NativeAlignment CellTextAligment
    {
        get
        {
            return _cellTextAligment;
        }
        set
        {
            _cellTextAligment = value;
            // Rebuilt on each assignment so the format always matches the alignment.
            _cellStringformat = Utils.GetStringFormatFromDataGridViewContentAlignment(_cellTextAligment);
        }
    }

    public TPOChartStatisticRenderer(Chart chart)
        : base(chart)
    {
        // ThemeChanged runs before InitColumBook, while ColumnsSettings is still null, so its
        // ModifyColumnColor calls return early; here it only fills the color fields that
        // InitColumBook then applies.
        ThemeChanged(true);

        InitColumBook();

        CellTextAligment = NativeAlignment.Center;

        // Localize walks ColumnsSettings, so it must come after InitColumBook.
        Localize();
    }

    private void InitColumBook()
    {
        // A fresh dictionary replaces any existing settings, and the insertion order below becomes
        // the initial row order.
        ColumnsSettings = new Dictionary<TPOChartStatisticRendererItemType, ChartBarStatisticRendererColumnSettings>();

        // Twenty-three statistics in display order; each starts hidden and gets its own settings
        // object, so later lookups by any of these keys find an entry.
        foreach (var mode in new[] {
            TPOChartStatisticRendererItemType.TPO,
            TPOChartStatisticRendererItemType.VAH,
            TPOChartStatisticRendererItemType.VAL,
            TPOChartStatisticRendererItemType.POC,
            TPOChartStatisticRendererItemType.MidPoint,
            TPOChartStatisticRendererItemType.RF,
            TPOChartStatisticRendererItemType.Volume,
            TPOChartStatisticRendererItemType.Delta,
            TPOChartStatisticRendererItemType.Trades,
            TPOChartStatisticRendererItemType.TPOUp,
            TPOChartStatisticRendererItemType.TPODown,
            TPOChartStatisticRendererItemType.POCCount,
            TPOChartStatisticRendererItemType.VAVolume,
            TPOChartStatisticRendererItemType.ProfileRange,
            TPOChartStatisticRendererItemType.ProfileRangeTicks,
            TPOChartStatisticRendererItemType.VARange,
            TPOChartStatisticRendererItemType.VARangeTicks,
            TPOChartStatisticRendererItemType.IBHigh,
            TPOChartStatisticRendererItemType.IBLow,
            TPOChartStatisticRendererItemType.IBRange,
            TPOChartStatisticRendererItemType.IBRangeTicks,
            TPOChartStatisticRendererItemType.IBVolume,
            TPOChartStatisticRendererItemType.OpenInterest,
        })
        {
            ColumnsSettings[mode] = new ChartBarStatisticRendererColumnSettings
            {
                Visible = false
            };
        }

        // Default visible set is TPO, VAH, VAL, POC and RF, which gives five rows; the lines that
        // set false only restate the value from the loop.
        ColumnsSettings[TPOChartStatisticRendererItemType.TPO].Visible = true;
        ColumnsSettings[TPOChartStatisticRendererItemType.VAH].Visible = true;
        ColumnsSettings[TPOChartStatisticRendererItemType.VAL].Visible = true;
        ColumnsSettings[TPOChartStatisticRendererItemType.POC].Visible = true;
        ColumnsSettings[TPOChartStatisticRendererItemType.MidPoint].Visible = false;
        ColumnsSettings[TPOChartStatisticRendererItemType.RF].Visible = true;
        ColumnsSettings[TPOChartStatisticRendererItemType.Volume].Visible = false;
        ColumnsSettings[TPOChartStatisticRendererItemType.Delta].Visible = false;
        // Delta is the only column that starts with negative highlighting, so GetPresentableValue
        // shades its positive and negative values from zero with separate colors.
        ColumnsSettings[TPOChartStatisticRendererItemType.Delta].UseNegativeHightLight = true;
        ColumnsSettings[TPOChartStatisticRendererItemType.Trades].Visible = false;
        ColumnsSettings[TPOChartStatisticRendererItemType.TPOUp].Visible = false;
        ColumnsSettings[TPOChartStatisticRendererItemType.TPODown].Visible = false;
        ColumnsSettings[TPOChartStatisticRendererItemType.POCCount].Visible = false;
        ColumnsSettings[TPOChartStatisticRendererItemType.VAVolume].Visible = false;
        ColumnsSettings[TPOChartStatisticRendererItemType.ProfileRange].Visible = false;
        ColumnsSettings[TPOChartStatisticRendererItemType.ProfileRangeTicks].Visible = false;
        ColumnsSettings[TPOChartStatisticRendererItemType.VARange].Visible = false;
        ColumnsSettings[TPOChartStatisticRendererItemType.VARangeTicks].Visible = false;
        ColumnsSettings[TPOChartStatisticRendererItemType.IBHigh].Visible = false;
        ColumnsSettings[TPOChartStatisticRendererItemType.IBLow].Visible = false;
        ColumnsSettings[TPOChartStatisticRendererItemType.IBRange].Visible = false;
        ColumnsSettings[TPOChartStatisticRendererItemType.IBRangeTicks].Visible = false;
        ColumnsSettings[TPOChartStatisticRendererItemType.IBVolume].Visible = false;
        ColumnsSettings[TPOChartStatisticRendererItemType.OpenInterest].Visible = false;

        // Copies the theme colors computed by the constructor's ThemeChanged call into each
        // column; Delta gets a positive and a negative color, while the other groups get only a
        // positive one and keep the default negative color.
        ModifyColumnColor(TPOChartStatisticRendererItemGroup.General, _positiveNegitiveColoumnColor);
        ModifyColumnColor(TPOChartStatisticRendererItemGroup.Volume, _positiveNeutralColoumnColor);
        ModifyColumnColor(TPOChartStatisticRendererItemGroup.Trades, _negativeNeutralColoumnColor);
        ModifyColumnColor(TPOChartStatisticRendererItemGroup.Delta, _neutralPositiveColoumnColor, _neutralNegativeColoumnColor);
    }

    /// <summary>
    /// Paints the table for the profiles the TPO chart currently displays, then the header strip to
    /// its right. The local row height splits the table bounds evenly among the visible rows, while
    /// _rowHeight, the measured font height, only feeds GetHeight, which Size reports as the
    /// requested height.
    /// </summary>
    public override void Draw(Graphics gr, ChartWindow window, ChartWindowsContainerBase windowsContainer, object advParams = null)
    {
        // When the renderer is hidden, or there is no series or symbol yet, nothing is drawn and
        // _drawedRectangle keeps its last value.
        if (!Visible)
        {
            return;
        }

        if (chart.MainCashItemSeries == null)
        {
            return;
        }

        if (chart.Model.Symbol == null)
        {
            return;
        }

        // Volume labels depend on the symbol's volume type, so a switch of symbol type triggers a
        // relabel before drawing.
        if (_symbolVolumeType != chart.Model.Symbol.VolumeType)
        {
            Localize();
        }

        var mainCashItemSeries = chart.MainCashItemSeries;

        // advParams supplies the layout info whose PreferredWidthScales sets the header width
        // further down.
        var param = (ChartRendererDrawingAdvancedParams)advParams;

        // The series cache is taken as a TPO cache; its Profiles list drives the table columns.
        var cashItem = (TPOChartCasheItem)mainCashItemSeries.CashItem;

        var sizeF = gr.MeasureString(MORE_STRING, _headerFont);
        _rowHeight = sizeF.Height;

        #region Preapre all data

        // Rectangle returns a struct, so growing this copy leaves _rectangle unchanged.
        var rect = Rectangle;
        rect.Height += 2;

        var valuesProvider = mainCashItemSeries.ChartScreenData;

        // t0 and t1 are the times of the first and last on-screen values; GetItemsMinMedMaxs uses
        // them to limit the min/max scan to profiles that overlap the view.
        var t0 = valuesProvider.First().Time;
        var t1 = valuesProvider.Last().Time;
        // The clip keeps cell text and grid lines inside the table bounds, and the finally block
        // removes it.
        gr.SetClip(rect);

        float rowHeight = 0;
        var dataHoveredIndex = -1;
        // With no visible columns the division is skipped and rowHeight stays 0; the cell loops
        // then draw nothing and no row can be hovered.
        var profileCount = VisibleColumnsCount;
        if (profileCount != 0)
        {
            // Example: bounds 100 px high become 102 after the increase above, and with five
            // visible rows each row is 20.4 px.
            rowHeight = rect.Height / (float)profileCount;
        }


        try
        {
            // Ranges are computed once per frame for every statistic, visible or not, so each
            // cell's shading is relative to the profiles on screen.
            var minMaxs = GetItemsMinMedMaxs(
                cashItem, t0, t1);

            // Maps a profile's left time to where the TPO chart renderer placed it; only profiles
            // in this map get a column, which keeps each column under its profile.
            var dic = ((TPOChart)chart).TPOChartRenderer.DisplayedProfiles;

            var rectf = RectangleF.Empty;

            var i = 0;
            // These hold x positions: the leftmost and rightmost edges of the drawn profile cells,
            // which bound the horizontal grid lines.
            var ymax = int.MinValue;
            var ymin = int.MaxValue;

            foreach (var item in cashItem.Profiles)
            {
                // Profiles with no data, or that the TPO renderer did not place, get no column.
                if (item.Profiles.Count == 0)
                {
                    continue;
                }

                if (!dic.TryGetValue(item.LeftTime, out var displayedProfile))
                {
                    continue;
                }

                var min = displayedProfile.Rectangle.Left;
                // The cell spans the profile's own rectangle plus its right technical zone, the
                // margin between profiles and one pixel. Example: left 100, right 160, zone 10 and
                // margin 4 give a cell from 100 to 175, 75 px wide.
                var max = displayedProfile.Rectangle.Right + item.RightTechnicalZoneWidth + ((TPOChart)chart).TPOChartSettings.MarginBetweenProfiles + 1;

                if (min < ymin)
                {
                    ymin = min;
                }

                if (max > ymax)
                {
                    ymax = max;
                }

                rectf = new RectangleF(min, 0, max - min, rowHeight);

                // The row index counts only visible columns, so a hidden entry takes no space.
                i = 0;

                foreach (var categoryEntry in ColumnsSettings)
                {
                    var mode = categoryEntry.Key;

                    if (ColumnsSettings[mode].Visible)
                    {
                        rectf.Y = rect.Top + i * rowHeight;

                        // Hover depends only on the cursor's Y, with inclusive bounds; at a shared
                        // boundary the lower row wins because it is tested later. Every profile
                        // produces the same index, so repeated assignment does not change the
                        // result.
                        if (rectf.Top <= chart.CursorPosition.Y
                            && rectf.Bottom >= chart.CursorPosition.Y)
                        {
                            dataHoveredIndex = i;
                        }

                        ++i;

                        // Holds the formatted text and an optional shading brush for this
                        // statistic in this profile.
                        var cellData = GetPresentableValue(item, mode, gr, rectf.Width, minMaxs);

                        // There is no brush when the value is NaN, when the statistic has no range
                        // entry, or when its range is flat, so those cells stay unshaded.
                        if (cellData.BackColor is not null)
                        {
                            gr.FillRectangle(cellData.BackColor, rectf.X, rectf.Y, rectf.Width, rectf.Height);
                        }

                        // Cells 20 px wide or less keep their shading but get no text, not even
                        // the "..." marker.
                        if (rectf.Width > 20)
                        {
                            gr.DrawString(cellData.Text,
                                _headerFont,
                                _cellForeColor,
                                rectf,
                                _cellStringformat
                                );
                        }
                    }

                }

                // Left border of this profile's column, from y = 0 down to the bottom of the last
                // visible row.
                gr.DrawLine(_gridPen,
                             rectf.X, 0,
                             rectf.X, rectf.Bottom);
            }

            // One closing line on the right edge of the last drawn column; if no profile was
            // drawn, rectf is still empty and the line sits at the origin.
            gr.DrawLine(_gridPen,
                rectf.Right, 0,
                rectf.Right, rectf.Bottom);

            // The second pass draws only the horizontal grid lines, so only this rectangle's Y is
            // used, kept in step with the rows.
            rectf = new RectangleF(0, 0, rect.Width, rowHeight);

            i = 0;
            foreach (var categoryEntry in ColumnsSettings)
            {
                var mode = categoryEntry.Key;

                if (ColumnsSettings[mode].Visible)
                {
                    rectf.Y = rect.Top + i * rowHeight;

                    ++i;

                    // A line at the top of each visible row, from the leftmost to the rightmost
                    // drawn cell.
                    gr.DrawLine(_gridPen,
                        ymin, rectf.Y,
                        ymax, rectf.Y);
                }
            }

            // The hovered row gets lines at its top and bottom across the whole table width, not
            // only under the drawn profiles.
            if (dataHoveredIndex != -1)
            {
                var y1 = rect.Top + dataHoveredIndex * rowHeight;

                var y2 = y1 + rowHeight;

                // The bottom line is pulled one pixel inside the bounds so it stays within the
                // clip. Example: top 0, height 102 and five rows of 20.4 put the last row's bottom
                // at 102, which equals rect.Bottom, so the line is drawn at 101.
                if (y2 >= rect.Bottom)
                {
                    y2 = rect.Bottom - 1;
                }

                gr.DrawLine(_hoverPen, rect.X, y1, rect.Right, y1);
                gr.DrawLine(_hoverPen, rect.X, y2, rect.Right, y2);
            }

        }
        catch (Exception ex)
        {
            // The exception is logged and does not leave Draw, so _drawedRectangle and the header
            // below are still updated and drawn.
            Core.Instance.Loggers.Log(ex);
        }
        finally
        {
            // Always removes the table clip, so DrawHeader applies its own clip to an unclipped
            // surface.
            gr.ResetClip();
        }
        #endregion

        // The header strip takes the width the layout reserves for price scales and sits
        // immediately right of the table.
        var width = param.LayoutInfo.PreferredWidthScales;

        // Hit area for GetContextMenu: the table bounds widened to include the header strip.
        _drawedRectangle = new Rectangle(
            rect.Left,
            rect.Top,
            rect.Width + width,
            rect.Height
            );

        // Passes the same local row height so header rows line up with the cells, and the hover
        // index so the hovered label uses the hovered text color.
        DrawHeader(gr, rect.Right, rect.Top, rect.Bottom, width, rowHeight, dataHoveredIndex);
    }

    /// <summary>
    /// Collects, for each statistic, the smallest and largest non-NaN value among profiles that
    /// have data and overlap the visible span. A statistic whose values are all NaN gets no entry,
    /// which GetPresentableValue treats as no shading. Example: Delta values of -50, 20 and 80 give
    /// Min -50 and Max 80.
    /// </summary>
    private Dictionary<TPOChartStatisticRendererItemType, MinMax> GetItemsMinMedMaxs(TPOChartCasheItem cashItem, long t0, long t1)
    {
        var dic = new Dictionary<TPOChartStatisticRendererItemType, MinMax>();

        foreach (var pc in cashItem.Profiles)
        {
            // A profile is skipped when it ends before t0, starts after t1 or has no data; t0 and
            // t1 are compared with the Ticks of the profile times.
            if (pc.RightTime.Ticks < t0 || pc.LeftTime.Ticks > t1 || pc.Profiles.Count == 0)
            {
                continue;
            }

            // Every key is scanned, not only the visible columns, so values backed by volume info
            // are requested here too.
            foreach (var mode in ColumnsSettings.Keys)
            {
                double val = GetValue(pc, mode);

                if (double.IsNaN(val))
                {
                    continue;
                }

                // The first value sets both ends of the range, and later values can only widen it.
                if (!dic.ContainsKey(mode))
                {
                    dic[mode] = new MinMax { Min = val, Max = val };
                }
                else
                {
                    dic[mode].Min = Math.Min(dic[mode].Min, val);
                    dic[mode].Max = Math.Max(dic[mode].Max, val);
                }
            }
        }

        return dic;
    }

    public override bool StoreSettingsManually => true;

    /// <summary>
    /// Shows this renderer's menu only for non-middle clicks inside the last painted table and
    /// header; any other click falls back to the base menu.
    /// </summary>
    public override NativeContextMenu GetContextMenu(NativeMouseEventArgs e, ChartBase chart)
    {
        if (!Visible || e.Button == NativeMouseButtons.Middle || _drawedRectangle.Contains(e.Location) == false)
        {
            return base.GetContextMenu(e, chart);
        }

        var strip = new NativeContextMenu();
        // Opens the column priority form through OpenSettingsForm.
        strip.Items.Add(new NativeMenuItem { Text = "Settings...", Action = OpenSettingsForm });

        strip.Items.Add(new NativeMenuSeparator());

        // One visibility toggle command per statistic, in row order, run through the chart's
        // command processor.
        foreach (KeyValuePair<TPOChartStatisticRendererItemType, ChartBarStatisticRendererColumnSettings> column in ColumnsSettings)
        {
            strip.Items.Add(new SetProfileStatisticsColumnVisibilityChartCommand(this, column.Key).ToNativeMenuItem(this.chart.CommandProcessor));
        }

        return strip;
    }

    /// <summary>
    /// Turns a value into cell text. Prices use the symbol's price format, and quantities use the
    /// chart's quantity formatter with the lots preference for the symbol type. Everything else,
    /// such as TPO counts, RF and tick counts, uses ToString. If the text is wider than
    /// imgPartWidth in the header font, "..." is returned instead.
    /// </summary>
    private string GetFormattedValue(object value, TPOChartStatisticRendererItemType item, Graphics g, float imgPartWidth)
    {
        // Unboxing requires a boxed double, which GetPresentableValue passes; any other boxed type
        // would throw InvalidCastException here.
        var d = (double)value;

        var txt = item switch
        {
            TPOChartStatisticRendererItemType.VAH
            or TPOChartStatisticRendererItemType.VAL
            or TPOChartStatisticRendererItemType.POC
            or TPOChartStatisticRendererItemType.MidPoint
            or TPOChartStatisticRendererItemType.ProfileRange
            or TPOChartStatisticRendererItemType.VARange
            or TPOChartStatisticRendererItemType.IBHigh
            or TPOChartStatisticRendererItemType.IBLow
            or TPOChartStatisticRendererItemType.IBRange
            => chart.Model.Symbol.FormatPrice(d),

            TPOChartStatisticRendererItemType.Volume
            or TPOChartStatisticRendererItemType.Delta
            or TPOChartStatisticRendererItemType.Trades
            or TPOChartStatisticRendererItemType.VAVolume
            or TPOChartStatisticRendererItemType.IBVolume
            or TPOChartStatisticRendererItemType.OpenInterest
            => chart.FormattedValueProvider.FormatQuantity(d, chart.Model.Symbol, Application.Instance.NeedDisplayQuantityInLots(chart.Model.Symbol.SymbolType)),

            _ => value.ToString()
        };

        var size = g.MeasureString(txt, _headerFont);

        if (size.Width <= imgPartWidth)
        {
            return txt;
        }

        return MORE_STRING;
    }

    /// <summary>
    /// Builds the text and shading of one cell. The shading keeps the highlight color's RGB and
    /// scales its alpha by the value's place in the statistic's range. Positive values use (val -
    /// min) / (max - min), and zero or negative values use one minus that fraction, so among them
    /// the one nearest min is strongest.
    /// </summary>
    private CellData GetPresentableValue(TPOChartItem tpoData, TPOChartStatisticRendererItemType mode, Graphics g,
        float imgPartWidth, Dictionary<TPOChartStatisticRendererItemType, MinMax> minMaxs)
    {
        var cellData = new CellData();
        var val = GetValue(tpoData, mode);

        // NaN means no data, so the cell gets empty text and no shading.
        if (double.IsNaN(val))
        {
            cellData.Text = string.Empty;
            return cellData;
        }

        cellData.Text = GetFormattedValue(val, mode, g, imgPartWidth);

        // No shading when the statistic has no range entry or when all its on-screen values are
        // equal.
        if (minMaxs.ContainsKey(mode))
        {
            var min = minMaxs[mode].Min;
            var max = minMaxs[mode].Max;

            if (max != min)
            {
                Color highlightColor;

                // With negative highlighting the range is split at zero. Positive values are
                // scaled between 0 and max with the positive color, and zero or negative values
                // between min and 0 with the negative color.
                if (ColumnsSettings[mode].UseNegativeHightLight)
                {
                    if (val > 0)
                    {
                        min = 0;
                        highlightColor = ColumnsSettings[mode].PositiveHighlightColor;
                    }
                    else
                    {
                        max = 0;
                        highlightColor = ColumnsSettings[mode].NegativeHighlightColor;
                    }
                }
                else
                {
                    highlightColor = ColumnsSettings[mode].PositiveHighlightColor;
                }

                // Checked again because the split at zero can collapse the range; for example, a
                // zero value when min is already 0 makes both ends 0.
                if (max != min)
                {
                    // Example: Delta range -50 to 80 with a highlight alpha of 127. Value 20 gives
                    // 127 * 20/80 = 31.75, rounded to 32. Value -40 uses min -50 and max 0, so 1 -
                    // 10/50 = 0.8 and 127 * 0.8 = 101.6, rounded to 102.
                    var alpha = val > 0
                        ? (int)Math.Round(highlightColor.A * ((val - min) / (max - min)), 0)
                        : (int)Math.Round(highlightColor.A * (1 - ((val - min) / (max - min))), 0);

                    // A value outside the scanned range pushes the fraction past 0 or 1; clamping
                    // keeps Color.FromArgb, which rejects an alpha outside 0 to 255, from
                    // throwing.
                    if (alpha > 255)
                    {
                        alpha = 255;
                    }
                    else if (alpha < 0)
                    {
                        alpha = 0;
                    }

                    cellData.BackColor = new SolidBrush(Color.FromArgb(alpha, highlightColor));
                }
            }
        }

        return cellData;
    }

    /// <summary>
    /// Reads one statistic from a profile. Volume, Delta, Trades and VA volume come from volume
    /// info built from the series' historical data and the sessions container, and are NaN when
    /// that info is missing or has no data. Tick counts divide a price range by the current tick
    /// size. A mode not listed here returns 0.
    /// </summary>
    public double GetValue(TPOChartItem tpoItem, TPOChartStatisticRendererItemType mode)
    {
        var val = 0d;

        switch (mode)
        {
            case TPOChartStatisticRendererItemType.TPO:

                val = tpoItem.TPO;

                break;

            case TPOChartStatisticRendererItemType.VAH:

                val = tpoItem.VolumeAreaUpperPrice;

                break;

            case TPOChartStatisticRendererItemType.VAL:

                val = tpoItem.VolumeAreaDownPrice;

                break;
            case TPOChartStatisticRendererItemType.POC:

                val = tpoItem.POCLevel;

                break;
            case TPOChartStatisticRendererItemType.MidPoint:

                val = tpoItem.MidPointLevel;

                break;

            case TPOChartStatisticRendererItemType.RF:

                val = tpoItem.RF;

                break;

            case TPOChartStatisticRendererItemType.Volume:

                // Requested again on each call for each mode backed by volume info.
                var volumeInfo = tpoItem.GetTPOChartItemVolumeInfo(chart.MainCashItemSeries.CashItem.historicalData, chart.Model.SessionsContainer);

                if (volumeInfo != null
                    && volumeInfo.HaveAnyData)
                {
                    val = volumeInfo.TotalVolume;
                }
                else
                {
                    val = double.NaN;
                }
                break;

            case TPOChartStatisticRendererItemType.Delta:

                var deltaInfo = tpoItem.GetTPOChartItemVolumeInfo(chart.MainCashItemSeries.CashItem.historicalData, chart.Model.SessionsContainer);

                if (deltaInfo != null
                    && deltaInfo.HaveAnyData)
                {
                    val = deltaInfo.TotalDelta;
                }
                else
                {
                    val = double.NaN;
                }
                break;

            case TPOChartStatisticRendererItemType.Trades:

                var tradesInfo = tpoItem.GetTPOChartItemVolumeInfo(chart.MainCashItemSeries.CashItem.historicalData, chart.Model.SessionsContainer);

                if (tradesInfo != null
                    && tradesInfo.HaveAnyData)
                {
                    val = tradesInfo.TotalTrades;
                }
                else
                {
                    val = double.NaN;
                }
                break;

            case TPOChartStatisticRendererItemType.TPOUp:

                val = tpoItem.TPO_Up;

                break;

            case TPOChartStatisticRendererItemType.TPODown:

                val = tpoItem.TPO_Down;

                break;

            case TPOChartStatisticRendererItemType.POCCount:

                val = tpoItem.POC_TPO_Count;

                break;

            case TPOChartStatisticRendererItemType.VAVolume:

                var vaInfo = tpoItem.GetTPOChartItemVolumeInfo(chart.MainCashItemSeries.CashItem.historicalData, chart.Model.SessionsContainer);

                if (vaInfo != null
                    && vaInfo.HaveAnyData)
                {
                    val = vaInfo.TotalVolumeVA;
                }
                else
                {
                    val = double.NaN;
                }
                break;

            case TPOChartStatisticRendererItemType.ProfileRange:

                val = tpoItem.Profile_Range;

                break;

            case TPOChartStatisticRendererItemType.ProfileRangeTicks:

                // The division is done in decimal so that a whole number of ticks comes out exact;
                // for example, 0.3 over 0.1 gives 3, where double arithmetic gives
                // 2.9999999999999996.
                val = (double)((decimal)tpoItem.Profile_Range / (decimal)chart.Model.CurrentSymbolTickSize);

                break;

            case TPOChartStatisticRendererItemType.VARange:

                val = tpoItem.VA_Range;

                break;

            case TPOChartStatisticRendererItemType.VARangeTicks:

                val = (double)((decimal)tpoItem.VA_Range / (decimal)chart.Model.CurrentSymbolTickSize);

                break;

            case TPOChartStatisticRendererItemType.IBHigh:

                val = tpoItem.IBUpperPrice;

                break;

            case TPOChartStatisticRendererItemType.IBLow:

                val = tpoItem.IBDownPrice;

                break;

            case TPOChartStatisticRendererItemType.IBRange:

                val = tpoItem.IB_Range;

                break;

            case TPOChartStatisticRendererItemType.IBRangeTicks:

                // Converting NaN to decimal throws OverflowException, so a missing IB range is
                // returned as NaN before the division.
                if (double.IsNaN(tpoItem.IB_Range))
                {
                    val = double.NaN;
                }
                else
                {
                    val = (double)((decimal)tpoItem.IB_Range / (decimal)chart.Model.CurrentSymbolTickSize);
                }

                break;

            case TPOChartStatisticRendererItemType.IBVolume:

                val = tpoItem.IBVolume;

                break;

            case TPOChartStatisticRendererItemType.OpenInterest:

                val = tpoItem.OpenInterest;

                break;
        }

        return val;
    }

    /// <summary>
    /// Sets both highlight colors on every column whose group matches; negative defaults to an
    /// empty color, which the non-Delta groups receive. Returns without change while
    /// ColumnsSettings is null, as during the constructor's first ThemeChanged call.
    /// </summary>
    private void ModifyColumnColor(TPOChartStatisticRendererItemGroup group, Color positive, Color negative = default)
    {
        if (ColumnsSettings == null)
        {
            return;
        }
        foreach (var column in ColumnsSettings)
        {
            var type = GetColumnGroup(column.Key);

            if (group != type)
            {
                continue;
            }

            column.Value.PositiveHighlightColor = positive;
            column.Value.NegativeHighlightColor = negative;
        }
    }

    /// <summary>
    /// Maps a statistic to its color group: Volume and VA volume share the Volume group, Delta and
    /// Trades each have their own, and all others, including IB volume and open interest, fall into
    /// General.
    /// </summary>
    private static TPOChartStatisticRendererItemGroup GetColumnGroup(TPOChartStatisticRendererItemType type)
    {
        return type switch
        {
            TPOChartStatisticRendererItemType.Volume
            or TPOChartStatisticRendererItemType.VAVolume => TPOChartStatisticRendererItemGroup.Volume,
            TPOChartStatisticRendererItemType.Delta => TPOChartStatisticRendererItemGroup.Delta,
            TPOChartStatisticRendererItemType.Trades => TPOChartStatisticRendererItemGroup.Trades,
            _ => TPOChartStatisticRendererItemGroup.General,
        };
    }

    /// <summary>
    /// Rebuilds every color from the selected theme and pushes the group colors into the columns,
    /// replacing any colors chosen in settings. The five group colors use alpha 127, which
    /// GetPresentableValue then scales per cell, so by default a cell is never more than about half
    /// opaque.
    /// </summary>
    public override void ThemeChanged(bool applyToTable)
    {
        base.ThemeChanged(applyToTable);

        _positiveNegitiveColoumnColor = Color.FromArgb(127, Application.Instance.Themes.SelectedTheme.SecondaryBackColor);
        _positiveNeutralColoumnColor = Color.FromArgb(127, Application.Instance.Themes.SelectedTheme.AccentColor);
        _negativeNeutralColoumnColor = Color.FromArgb(127, Application.Instance.Themes.SelectedTheme.WarningColor);
        _neutralPositiveColoumnColor = Color.FromArgb(127, Application.Instance.Themes.SelectedTheme.SuccessColor);
        _neutralNegativeColoumnColor = Color.FromArgb(127, Application.Instance.Themes.SelectedTheme.DangerColor);

        GridColor = Application.Instance.Themes.SelectedTheme.MiddleBackColor;
        FontColor = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
        HeaderFontColor = Application.Instance.Themes.SelectedTheme.DisabledTextColor;
        HeaderBackColor = Color.Empty;
        HeaderGridColor = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;
        HoveredHeaderFontColor = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
        HoverLineColor = Application.Instance.Themes.SelectedTheme.SecondaryTextColor;
        DefaultCellColor = Application.Instance.Themes.SelectedTheme.MiddleBackColor;
        // The header font is also reset to the table default on each theme change, dropping a font
        // chosen in settings.
        _headerFont = Resources.Fonts.TableDefault;
        // HeaderGridColor and HeaderBackColor are assigned a second time here, and these last
        // values are the ones that stay.
        HeaderGridColor = Application.Instance.Themes.SelectedTheme.PrimaryBackColor;
        HeaderBackColor = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;

        ModifyColumnColor(TPOChartStatisticRendererItemGroup.General, _positiveNegitiveColoumnColor);
        ModifyColumnColor(TPOChartStatisticRendererItemGroup.Volume, _positiveNeutralColoumnColor);
        ModifyColumnColor(TPOChartStatisticRendererItemGroup.Trades, _negativeNeutralColoumnColor);
        ModifyColumnColor(TPOChartStatisticRendererItemGroup.Delta, _neutralPositiveColoumnColor, _neutralNegativeColoumnColor);
    }

    /// <summary>
    /// Draws one label per visible column in a strip that starts at x, using the same row height
    /// and top as the table so labels line up with their rows. Each background is 3 px taller than
    /// the row step, so consecutive backgrounds overlap by 3 px.
    /// </summary>
    private void DrawHeader(Graphics gr, float x, float y, float y1, float width, float rowHeight, int hoveredIndex)
    {
        try
        {
            // Clips to the strip, one pixel wider than the header and three pixels taller than the
            // bounds; the finally block resets the clip even if drawing throws.
            gr.SetClip(new RectangleF(x, y, width + 1, Rectangle.Height + 3));
            var i = 0;
            var rectf = new RectangleF(x + 1, 0, width, rowHeight + 3);

            foreach (var categoryEntry in ColumnsSettings)
            {
                // Y is recomputed for hidden entries too, but i only advances on visible ones, so
                // hidden entries do not shift later rows.
                rectf.Y = y + i * rowHeight;

                var mode = categoryEntry.Key;

                if (ColumnsSettings[mode].Visible)
                {
                    gr.FillRectangle(_hederBrush, rectf.X, rectf.Y, rectf.Width, rectf.Height);

                    // hoveredIndex counts visible rows in the same way as Draw, so this check
                    // selects the hovered row's label.
                    if (hoveredIndex != i)
                    {
                        gr.DrawString(
                            categoryEntry.Value.Text,
                            _headerFont,
                            _headerForeColor,
                            rectf,
                            Utils.StringFormatNearCenter
                            );
                    }
                    else
                    {
                        gr.DrawString(
                            categoryEntry.Value.Text,
                            _headerFont,
                            _headerForeColorHovered,
                            rectf,
                            Utils.StringFormatNearCenter
                            );
                    }

                    ++i;
                }
            }

            return;
        }
        finally
        {
            gr.ResetClip();
        }
    }

    /// <summary>
    /// Reloads every header label and records the symbol's volume type, or the default type when
    /// there is no symbol, so Draw can tell when the labels are out of date.
    /// </summary>
    public override void Localize()
    {
        SymbolVolumeType localeSymbolVolumeType = default;

        if (chart.Model.Symbol != null)
        {
            localeSymbolVolumeType = chart.Model.Symbol.VolumeType;
        }

        foreach (var categoryEntry in ColumnsSettings)
        {
            categoryEntry.Value.Text = GetLocalized(categoryEntry.Key);
        }

        _symbolVolumeType = localeSymbolVolumeType;

        base.Localize();
    }

    /// <summary>
    /// Short localized labels for the header and the settings list; an unknown value gives an empty
    /// string.
    /// </summary>
    public static string GetLocalized(TPOChartStatisticRendererItemType mode)
    {
        var s = mode switch
        {
            TPOChartStatisticRendererItemType.TPO => loc._("TPO"),
            TPOChartStatisticRendererItemType.VAH => loc._("VAH"),
            TPOChartStatisticRendererItemType.VAL => loc._("VAL"),
            TPOChartStatisticRendererItemType.POC => loc._("POC"),
            TPOChartStatisticRendererItemType.MidPoint => loc._("Mid"),
            TPOChartStatisticRendererItemType.RF => loc._("RF"),
            TPOChartStatisticRendererItemType.Volume => loc._("Vol"),
            TPOChartStatisticRendererItemType.Delta => loc._("Delta"),
            TPOChartStatisticRendererItemType.Trades => loc._("Trades"),
            TPOChartStatisticRendererItemType.TPOUp => loc._("TPO Up"),
            TPOChartStatisticRendererItemType.TPODown => loc._("TPO Down"),
            TPOChartStatisticRendererItemType.POCCount => loc._("POC Count"),
            TPOChartStatisticRendererItemType.VAVolume => loc._("VA Vol"),
            TPOChartStatisticRendererItemType.ProfileRange => loc._("Profile Range"),
            TPOChartStatisticRendererItemType.ProfileRangeTicks => loc._("Profile Range Ticks"),
            TPOChartStatisticRendererItemType.VARange => loc._("VA Range"),
            TPOChartStatisticRendererItemType.VARangeTicks => loc._("VA Range Ticks"),
            TPOChartStatisticRendererItemType.IBHigh => loc._("IB High"),
            TPOChartStatisticRendererItemType.IBLow => loc._("IB Low"),
            TPOChartStatisticRendererItemType.IBRange => loc._("IB Range"),
            TPOChartStatisticRendererItemType.IBRangeTicks => loc._("IB Range Ticks"),
            TPOChartStatisticRendererItemType.IBVolume => loc._("IB Vol"),
            TPOChartStatisticRendererItemType.OpenInterest => loc._("OI"),
            _ => string.Empty,
        };

        return s;
    }

    /// <summary>
    /// Requested height of the docked area: visible rows times the measured line height, or 0 when
    /// hidden. Example: five rows at a measured 15 px give 75.
    /// </summary>
    private int GetHeight()
    {
        if (!Visible)
        {
            return 0;
        }

        var profileCount = VisibleColumnsCount;

        return (int)(profileCount * _rowHeight);
    }

    public override void Dispose()
    {
        // Marks the renderer as no longer alive before the base cleanup.
        IsAlive = false;

        base.Dispose();
    }

    /// <summary>
    /// Width needed to fit the widest visible header label plus 5 px, rounded up; 0 when no column
    /// is visible.
    /// </summary>
    public int GetPreferredHederWidth(Graphics gr)
    {
        var max = 0;

        foreach (var categoryEntry in ColumnsSettings)
        {
            var mode = categoryEntry.Key;

            if (ColumnsSettings[mode].Visible)
            {
                max = Math.Max(max, (int)Math.Ceiling(gr.MeasureString(categoryEntry.Value.Text,
                    _headerFont).Width + 5));
            }
        }

        return max;
    }

    /// <summary>
    /// Throws KeyNotFoundException for a statistic that is not in ColumnsSettings; InitColumBook
    /// adds every statistic it lists.
    /// </summary>
    internal bool GetColumnVisibility(TPOChartStatisticRendererItemType column)
    {
        return ColumnsSettings[column].Visible;
    }

    internal void SetColumnVisibility(TPOChartStatisticRendererItemType column, bool visible)
    {
        // Also raises ColumnsVisibilityWasChanged after changing the flag.
        ColumnsSettings[column].Visible = visible;

        ColumnsVisibilityWasChanged = true;
    }

    /// <summary>
    /// The getter exposes the current state as setting items. The setter applies whichever named
    /// items are present and ignores missing ones, so a partial list changes only what it contains.
    /// </summary>
    public override IList<SettingItem> Settings
    {
        get
        {
            var separatorGroup = new SettingItemSeparatorGroup(loc._("General"), 15)
            {
                ItemsEnabilitySettingName = RendererSettingsNamesStorage.Visible
            };

            var sets = new List<SettingItem>();

            // Every item except the hidden order group carries this relation, which enables it
            // only while Visible is true.
            var relation = new SettingItemRelationEnability(RendererSettingsNamesStorage.Visible, new object[] { true });
            sets.Add(new SettingItemBoolean(RendererSettingsNamesStorage.Visible, Visible)
            {
                Text = string.Format(loc._("Profiles statistics"), Array.Empty<object>()),
                SeparatorGroup = separatorGroup,
                SortIndex = 1000
            });

            // Each color item's name differs from its field: PositiveColoumnColor holds the
            // General group color, NeutralPositiveColoumnColor the Volume one and
            // NeutralNegativeColoumnColor the Trades one, and the setter reads them back with the
            // same mapping.
            sets.Add(new SettingItemColor(RendererSettingsNamesStorage.PositiveColoumnColor, _positiveNegitiveColoumnColor)
            {
                Text = string.Format(loc._("Main background color"), Array.Empty<object>()),
                ColorText = loc._("Value independent"),
                SeparatorGroup = separatorGroup,
                SortIndex = 1005,
                Relation = relation
            });

            // The label uses the name for the current SymbolVolumeType, so its text changes with
            // the symbol's volume type.
            sets.Add(new SettingItemColor(RendererSettingsNamesStorage.NeutralPositiveColoumnColor, _positiveNeutralColoumnColor)
            {
                Text = string.Format(loc._("\"{0}\" background color"), VolumeProfileUtils.GetLocalized(VolumeAnalysisField.Volume, SymbolVolumeType)),
                ColorText = loc._("Value independent"),
                SeparatorGroup = separatorGroup,
                SortIndex = 1009,
                Relation = relation
            });


            sets.Add(new SettingItemColor(RendererSettingsNamesStorage.NeutralNegativeColoumnColor, _negativeNeutralColoumnColor)
            {
                Text = string.Format(loc._("\"{0}\" background color"), VolumeProfileUtils.GetLocalized(VolumeAnalysisField.Trades, SymbolVolumeType)),
                ColorText = loc._("Value independent"),
                SeparatorGroup = separatorGroup,
                SortIndex = 1010,
                Relation = relation
            });

            // Delta is offered as a pair: the first color for positive values and the second for
            // negative ones.
            sets.Add(new SettingItemPairColor(RendererSettingsNamesStorage.DelteColoumnColors, new PairColor(_neutralPositiveColoumnColor, _neutralNegativeColoumnColor, "Highlight color if background color is positive and highlighting enabled", "Highlight color if background color is negative and highlighting enabled"))
            {
                Text = loc._("\"Delta\" background color"),
                SeparatorGroup = separatorGroup,
                SortIndex = 1020,
                Relation = relation
            });

            sets.Add(new SettingItemFont(RendererSettingsNamesStorage.HeaderFont, _headerFont)
            {
                Text = loc._("Header font"),
                SeparatorGroup = separatorGroup,
                SortIndex = 1022,
                Relation = relation
            });

            sets.Add(new SettingItemColor(RendererSettingsNamesStorage.FontColor, FontColor)
            {
                Text = loc._("Cell text color"),
                ColorText = loc._("Default"),
                SeparatorGroup = separatorGroup,
                SortIndex = 1024,
                Relation = relation
            });

            // The pair's first color is the header text and the second is the header background,
            // which is how the setter reads it back.
            sets.Add(new SettingItemPairColor(RendererSettingsNamesStorage.HeaderColors, new PairColor(HeaderFontColor, HeaderBackColor, "Default", "Value independent"))
            {
                Text = loc._("Header colors"),
                SortIndex = 1026,
                SeparatorGroup = separatorGroup,
                Relation = relation
            });

            sets.Add(new SettingItemColor(RendererSettingsNamesStorage.GridColor, GridColor)
            {
                Text = string.Format(loc._("Grid color"), Array.Empty<object>()),
                ColorText = loc._("Main panel background color"),
                SeparatorGroup = separatorGroup,
                SortIndex = 1027,
                Relation = relation
            });

            sets.Add(new SettingItemColor(RendererSettingsNamesStorage.HoverLineColor, HoverLineColor)
            {
                Text = string.Format(loc._("Hover line color"), Array.Empty<object>()),
                ColorText = loc._("Default"),
                SeparatorGroup = separatorGroup,
                SortIndex = 1028,
                Relation = relation
            });

            var separatorGroupHovered = new SettingItemSeparatorGroup(string.Empty, 20);

            // One nested boolean per statistic, named after the enum value so the setter can match
            // it back.
            var visible = ColumnsSettings.Select(x => (SettingItem)new SettingItemBoolean(x.Key.ToString(), x.Value.Visible) { Text = GetLocalized(x.Key) }).ToList();

            sets.Add(new SettingItemBooleanLocalized(
                RendererSettingsNamesStorage.VisibleMode,
                visible
                )
            {
                SeparatorGroup = separatorGroupHovered,
                SortIndex = 1030,
                Relation = relation
            }
            );

            // Sort indices are sent in a hidden group so the column order can be restored when the
            // settings are applied.
            var numbers = ColumnsSettings.Select(x => (SettingItem)new SettingItemInteger(x.Key.ToString(), x.Value.SortIndex)).ToList();

            sets.Add(new SettingItemGroup("Default items", numbers)
            {
                VisibilityMode = VisibilityMode.Hidden
            });

            return sets;
        }

        set
        {
            // Each lookup is optional: a missing or differently typed item leaves the current
            // value.
            var setting = value.GetItemByName(RendererSettingsNamesStorage.Visible) as SettingItemBoolean;

            if (setting != null)
            {
                Visible = (bool)setting.Value;
            }

            var setting2 = value.GetItemByName(RendererSettingsNamesStorage.PositiveColoumnColor) as SettingItemColor;

            if (setting2 != null)
            {
                // Storing the field and then calling ModifyColumnColor updates both the value the
                // getter reports and the colors used for shading.
                _positiveNegitiveColoumnColor = (Color)setting2.Value;
                ModifyColumnColor(TPOChartStatisticRendererItemGroup.General, _positiveNegitiveColoumnColor);
            }

            var setting4 = value.GetItemByName(RendererSettingsNamesStorage.NeutralPositiveColoumnColor) as SettingItemColor;

            if (setting4 != null)
            {
                _positiveNeutralColoumnColor = (Color)setting4.Value;
                ModifyColumnColor(TPOChartStatisticRendererItemGroup.Volume, _positiveNeutralColoumnColor);
            }

            var setting5 = value.GetItemByName(RendererSettingsNamesStorage.NeutralNegativeColoumnColor) as SettingItemColor;

            if (setting5 != null)
            {
                _negativeNeutralColoumnColor = (Color)setting5.Value;
                ModifyColumnColor(TPOChartStatisticRendererItemGroup.Trades, _negativeNeutralColoumnColor);
            }

            var setting6 = value.GetItemByName(RendererSettingsNamesStorage.DelteColoumnColors) as SettingItemPairColor;

            if (setting6 != null)
            {
                var clrs = (PairColor)setting6.Value;
                _neutralPositiveColoumnColor = clrs.Color1;
                _neutralNegativeColoumnColor = clrs.Color2;

                ModifyColumnColor(TPOChartStatisticRendererItemGroup.Delta, _neutralPositiveColoumnColor, _neutralNegativeColoumnColor);
            }

            var setting9 = value.GetItemByName(RendererSettingsNamesStorage.VisibleMode) as SettingItemBooleanLocalized;

            if (setting9 != null)
            {
                // Visibility flags are matched by enum name; statistics absent from the list keep
                // their current visibility.
                if (setting9.Value is List<SettingItem> list)
                {
                    foreach (var column in ColumnsSettings)
                    {
                        var set = list.GetItemByName(column.Key.ToString()) as SettingItemBoolean;

                        if (set != null)
                        {
                            column.Value.Visible = (bool)set.Value;
                        }
                    }
                }
            }

            // This name must match the literal used for the hidden group in the getter.
            var setting10 = value.GetItemByName("Default items")?.Value as List<SettingItem>;

            if (setting10 != null)
            {
                foreach (var column in ColumnsSettings)
                {
                    var set = setting10.GetItemByName(column.Key.ToString()) as SettingItemInteger;

                    if (set != null)
                    {
                        column.Value.SortIndex = (int)set.Value;
                    }
                }

                // Rebuilding the dictionary in SortIndex order is what changes the row order,
                // because every drawing and menu loop walks ColumnsSettings in enumeration order.
                // Entries with equal indices keep their previous relative order because OrderBy is
                // stable.
                ColumnsSettings = ColumnsSettings.OrderBy(x => x.Value.SortIndex).ToDictionary(x => x.Key, x => x.Value);
            }

            if (value.TryGetItemByName(RendererSettingsNamesStorage.HeaderFont, out var item))
            {
                // This font stays in use until the next ThemeChanged resets it.
                _headerFont = item.GetValue<Font>();
            }

            if (value.TryGetItemByName(RendererSettingsNamesStorage.FontColor, out item))
            {
                FontColor = item.GetValue<Color>();
            }

            if (value.TryGetItemByName(RendererSettingsNamesStorage.HeaderColors, out item))
            {
                var cls = item.GetValue<PairColor>();
                HeaderFontColor = cls.Color1;
                HeaderBackColor = cls.Color2;
            }

            if (value.TryGetItemByName(RendererSettingsNamesStorage.GridColor, out item))
            {
                GridColor = item.GetValue<Color>();
            }

            if (value.TryGetItemByName(RendererSettingsNamesStorage.HoverLineColor, out item))
            {
                HoverLineColor = item.GetValue<Color>();
            }
        }
    }

    internal override void OnVisibleChange(bool value)
    {
        chart.CommandProcessor.ExecuteCommand(new SetTimeStatisticsVisibilityChartCommand(chart, value));
    }

    /// <summary>
    /// Always docked at the bottom; assignments are ignored.
    /// </summary>
    public DockStyle Docking
    {
        get => DockStyle.Bottom;
        set
        {
        }
    }

    /// <summary>
    /// Only the height carries information: it comes from GetHeight and changes with the row count
    /// and the measured font height; assignments are ignored.
    /// </summary>
    public System.Drawing.Size Size
    {
        get => new Size(0, GetHeight());
        set
        {
        }
    }

    /// <summary>
    /// Table bounds assigned from outside; Draw, DrawHeader and the context menu's hit area all
    /// derive from them.
    /// </summary>
    public Rectangle Rectangle
    {
        get => _rectangle; set
        {
            _rectangle = value;
        }
    }

    /// <summary>
    /// Cleared by Dispose.
    /// </summary>
    public bool IsAlive { get; private set; } = true;

    internal bool ColumnsVisibilityWasChanged { get; set; } = false;
    internal bool RequiresVolumeAnalysisData
        => ColumnsSettings[TPOChartStatisticRendererItemType.Volume].Visible ||
        ColumnsSettings[TPOChartStatisticRendererItemType.Delta].Visible;

    /// <summary>
    /// Opens the visual priority plugin with every column settings object. Each object is tagged
    /// with its enum name as Id so SettingsCallback can map the returned items back to keys. The
    /// marker combines the cells plugin marker with the chart's ID.
    /// </summary>
    private void OpenSettingsForm(NativeMenuItem sender)
    {
        var args = new PluginParameters();

        args.Add(PluginOpenArgs.Callback, new Action<IEnumerable<IVisualPriority>>(SettingsCallback));

        var all = new List<IVisualPriority>();

        foreach (var column in ColumnsSettings)
        {
            column.Value.Id = column.Key.ToString();
            all.Add(column.Value);
        }

        args.Add(PluginOpenArgs.Items, all);
        args.Add(VisualPriorityNeededArgs.InCharPlugin, 1);
        args.Add(VisualPriorityNeededArgs.ShowVisibleInLayout, true);

        Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
        {
            Name = PluginName.VisualPriority,
            Marker = Marker.CellsPlugin + chart.ID,
            Parameters = args
        });
    }

    /// <summary>
    /// Replaces each column's settings with the object the form returned, found by parsing its Id
    /// back to the enum; Enum.Parse throws for an Id that is not an enum name. It then rebuilds the
    /// dictionary in SortIndex order so the new order takes effect.
    /// </summary>
    private void SettingsCallback(IEnumerable<IVisualPriority> items)
    {
        foreach (var item in items)
        {
            var type = (TPOChartStatisticRendererItemType)Enum.Parse(typeof(TPOChartStatisticRendererItemType), item.Id);

            ColumnsSettings[type] = (ChartBarStatisticRendererColumnSettings)item;
        }

        ColumnsSettings = ColumnsSettings.OrderBy(x => x.Value.SortIndex).ToDictionary(x => x.Key, x => x.Value);
    }
}
