/*
 * Paints the whole table into the given Graphics in one pass. It first counts visible rows,
 * decides whether the vertical scrollbar is needed and works out a width scale for stretchable
 * columns. It then lays out and paints the header, recording each column's HeaderDisplayRect, and
 * paints body rows from the first scrolled row, recording row and cell DisplayRectangles. Later
 * passes reuse those rectangles for grid lines, group rows, the totals row, drag markers, the
 * hover edit frame and the scrollbars. Several fields written here (cr_subtract,
 * freezedColumnIndex, minScrollVSize, _isContentHorisontalScrollbarVisible) are read again near
 * the top of the next call before being recomputed.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;

using TradingPlatform.BusinessLayer;
using static TradingPlatform.PresentationLayer.Plugins.Resources;
using TradingPlatform.PresentationLayer.Renderers.ScrollBar;
using TradingPlatform.Renderers;
namespace TradingPlatform.PresentationLayer.Renderers.Table
{
    /// <summary>
    /// Simple table renderer
    /// </summary>
    public partial class Table : BackgroundRenderer, IDisposable, ICustomizable, IColumnDefinitionProvider
    {
        /// <summary>
        /// Draw bitmap
        /// </summary>
        protected override void DrawBitmap(Graphics gr)
        {
            // Создаем битмапы для иконок сортировки
            if (DrawSortBitmaps)
            {
                //Рисуем битмапы в массив
                DrawSortBitmaps = false;
                // Runs only on a draw after DrawSortBitmaps was set; the flag is cleared just
                // above, so later draws skip the rebuild until it is set again.
                CreateSortBitmaps(gr);
            }

            // The surface is wiped first, so every element below must be painted on each call;
            // nothing from the previous frame survives.
            gr.Clear(BackColor);

            // Используем Font из темы
            Font defaultFont = Font;

            // Collects rows whose top edge falls inside the scrollable height; the list replaces
            // lastVisibleRows near the end of the method.
            List<TableRow> displayRows = new List<TableRow>();
            var numberOfRows = this.GetRowsCount(TableRowType.Visible);
            // Kept in a field because the vertical scrollbar section further down sizes its thumb
            // from this count.
            this.numberOfVisibleRows = numberOfRows;
            // Vertical space for rows. When the totals row is drawn outside the scroll area it
            // takes the bottom RowHeight, so that strip is subtracted below.
            int scrollHeight = this.ContentSizeHeight;
            if (!IsIncludeTotalInScrollRender && this.ShowTotal)
                scrollHeight -= RowHeight;
            // The scrollbar is needed when visible rows exceed the slots that fit, less one slot
            // for the header. Example: scrollHeight 200, RowHeight 20, headers on gives 200/20-1 =
            // 9 slots, so 10 rows show the bar and 9 do not.
            isVerticalScrollVisible = this.numberOfVisibleRows > scrollHeight / RowHeight - (this.ShowHeaders ? 1 : 0);
            // Without scroll fade a visible vertical bar gets its own strip: 4 pixels of bar width
            // plus 2 of spacing are taken from the right edge.
            int tableWidth = DisableScrollFade && isVerticalScrollVisible ? this.ContentSizeWidth - 4 - 2 : this.ContentSizeWidth;

            // With fading off, a further 6 pixels are removed whether or not the scrollbar shows.
            if (!this.UseScrollFade)
                tableWidth -= 6;

            // We do not take into account groupings in this value.
            int row_count = numberOfRows;
            // Y coordinate of the row being drawn: 0 for the header, then the top of each body row
            // in turn.
            int _now_drawing_row_index = 0;
            // Running X of the current column. It starts left of zero by the horizontal offset
            // SHIFT, so columns scrolled out to the left are drawn partly or wholly off the
            // surface.
            double cr_current = -this.SHIFT;
            // SIZE
            // WARNING! Шапка таблицы всегда должна быть ровной, ибо некоторые части в рисовании используют именно эту высоту
            Rectangle cellDisplayRect = new Rectangle
            {
                Height = RowHeight
            };
            // Full cell bounds without padding, reused for each cell's background and copied into
            // cell.DisplayRectangle.
            Rectangle rowRectangle = new Rectangle
            {
                Height = RowHeight
            };

            // Height of all visible rows plus the header, independent of scrolling. It sizes the
            // background fill and column stripes and can exceed the surface height.
            int table_height = (row_count + (ShowHeaders ? 1 : 0)) * RowHeight;

            // COLUMN SIZE

            double columnResizeCoeff = 1;
            // Reset on each draw. It ends as the summed width of visible columns (only the
            // non-fixed ones under Autosize) and later drives the horizontal scrollbar.
            this.cr_subtract = 0;
            // Autosize stretches non-fixed columns so that all visible columns together fill
            // tableWidth, while fixed columns keep their width.
            if (this.Autosize)
            {
                // Visibility is read from columns[i] while Hidden and Width come from
                // orderedColumns[i], so both lists must stay indexed in step.
                double absoluteWidth = 0;
                for (int i = 0; i < this.orderedColumns.Count; i++)
                    if (this.columns[i].visible && !this.orderedColumns[i].Hidden)
                        if (this.columns[i].FixedWidth)
                            absoluteWidth += this.orderedColumns[i].Width;
                        else
                            this.cr_subtract += this.orderedColumns[i].Width;

                // A zero stretchable width gives a coefficient of 0 instead of a division by zero.
                // Example: tableWidth 500, fixed 100, stretchable 200 gives (500-100)/200 = 2, so
                // each stretchable column is drawn twice as wide.
                if (this.cr_subtract == 0)
                    columnResizeCoeff = 0;
                else
                    columnResizeCoeff = (tableWidth - absoluteWidth) / this.cr_subtract;
            }
            else
            {
                // Without Autosize the coefficient stays 1 and cr_subtract becomes the full
                // content width. That width may exceed tableWidth and turn on the horizontal
                // scrollbar further down.
                for (int i = 0; i < this.orderedColumns.Count; i++)
                    if (this.columns[i].visible && !this.orderedColumns[i].Hidden)
                        this.cr_subtract += this.orderedColumns[i].Width;
            }

            // Saves this draw's coefficient in a field, so the value is still available after this
            // call returns.
            this.lastColumnResizeCoeff = columnResizeCoeff;

            // DRAWING BACKGROUND
            // common back color for all header columns
            gr.FillRectangle(backBrush, 0, 0, Autosize ? tableWidth : (int)cr_subtract, table_height);


            // Рисуем заголовок
            if (ShowHeaders)
            {
                // The header bounds are recorded for later use and span tableWidth. The fill and
                // border below span ContentSizeWidth, so they also cover the strip reserved for
                // the scrollbar.
                this.headerDisplayRectangle.X = 0;
                this.headerDisplayRectangle.Y = 0;
                this.headerDisplayRectangle.Height = RowHeight;
                this.headerDisplayRectangle.Width = tableWidth;

                gr.FillRectangle(_brush_FillingDefault, 0, 0, ContentSizeWidth, RowHeight);
                gr.DrawRectangle(DrawHeaderBorder, 0, 0, ContentSizeWidth - 1, RowHeight - 2);
            }
            else
                this.headerDisplayRectangle.Width = 0;

            // Columns are drawn in sortedColumns order. When a left-frozen column exists, a copy
            // of the list gets it appended last, so it is painted over whatever scrolled beneath
            // it at X 0.
            List<TableColumn> columnsToDraw = this.sortedColumns;
            int freezeColumnRight_2 = -1;
            // Brush in the table background colour. It blanks the frozen column's cells so that
            // scrolled content does not show through.
            SolidBrush backColorBrush = new SolidBrush(BackColor);
            if (this.LeftFreezedColumn != null)
            {
                columnsToDraw = new List<TableColumn>(this.sortedColumns);
                columnsToDraw.Add(this.LeftFreezedColumn);
                // Pixel width covered by the frozen column. Grid lines and hover frames inside it
                // are skipped later; -1 means no frozen column, so every right edge passes the >
                // test.
                freezeColumnRight_2 = (int)this.LeftFreezedColumn.Width;
            }

            // Despite its name, this holds the current column's width after scaling, not its
            // position.
            double now_drawing_column_x = 0;
            // Last visible column in drawing order; when a frozen column is appended, it ends up
            // here. It gets a narrower text area and, under Autosize, no trailing grid line, and
            // its index is saved at the end.
            TableColumn lastColumn2 = null;

            // First visible column in drawing order; its index is stored in freezedColumnIndex at
            // the end, and the next draw's group-row pass reads that value.
            TableColumn firstColumn2 = null;

            // Header pass: sets each visible column's HeaderDisplayRect, paints its header and
            // optional background stripe, and advances cr_current. Body cells and grid lines later
            // reuse these rectangles.
            for (int i = 0; i < columnsToDraw.Count; i++)
            {
                var tableColumn = columnsToDraw[i];
                if (!tableColumn.visible) continue;
                if (tableColumn.Hidden)
                    continue;

                lastColumn2 = tableColumn;

                if (firstColumn2 == null)
                    firstColumn2 = tableColumn;

                // WIDTH
                if (tableColumn.FixedWidth)
                    now_drawing_column_x = tableColumn.Width;
                else
                    now_drawing_column_x = tableColumn.Width * columnResizeCoeff;

                // X is rounded from a running double, so fractional scaled widths do not drift.
                // Example: widths of 33.3 give X values 0, 33 and 67.
                tableColumn.HeaderDisplayRect.X = (int)Math.Round(cr_current);
                tableColumn.HeaderDisplayRect.Y = _now_drawing_row_index;
                tableColumn.HeaderDisplayRect.Width = (int)Math.Round(now_drawing_column_x);

                // The frozen column is pinned at X 0 however far the table is scrolled.
                if (tableColumn == this.LeftFreezedColumn)     // it is left freeze column
                    tableColumn.HeaderDisplayRect.X = 0;

                // DRAWING COLUMN
                if (ShowHeaders)
                {
                    // Only the frozen column gets its own header fill, which covers the header
                    // text of columns scrolled beneath it.
                    tableColumn.HeaderDisplayRect.Height = RowHeight;
                    // Fill back color per column
                    SolidBrush b = null;

                    if (tableColumn == this.LeftFreezedColumn)
                        b = _brush_FillingDefault;

                    if (b != null)
                        gr.FillRectangle(b, tableColumn.HeaderDisplayRect);

                    // TEXT INIT
                    cellDisplayRect.X = (int)Math.Round(cr_current + _cellSpace);
                    // The text area is inset by _cellSpace on both sides of the column.
                    cellDisplayRect.Y = _now_drawing_row_index;
                    cellDisplayRect.Width = (int)Math.Round(now_drawing_column_x - 2 * _cellSpace);

                    // Headers 10 pixels wide or narrower get no text, checkbox or icons, but their
                    // rectangles are still recorded above.
                    if (cellDisplayRect.Width > 10)
                    {
                        Font drawnFont = defaultFont;
                        if (tableColumn.HeaderFont != null)
                            drawnFont = tableColumn.HeaderFont;

                        // Header text is centred by default; a column's own header format replaces
                        // that.
                        StringFormat SF = StringFormatCenter;
                        if (tableColumn.headerContentSF != null)    // personal alignment
                            SF = tableColumn.headerContentSF;


                        // If text does not fit - then move it left
                        SizeF sizeF = gr.MeasureString(tableColumn.HeaderText, drawnFont);
                        // When the text is wider than the cell less 20 pixels of icon room, it is
                        // left-aligned so its start stays visible.
                        if (sizeF.Width > cellDisplayRect.Width - 20)
                        {
                            SF = StringFormatLeftCenter;
                        }

                        // drawing header, sort rule icon and filter icon
                        if (tableColumn.ShowCheckBoxInHeader)
                        {
                            // Without header text the 16-pixel checkbox is centred; with text it
                            // sits at the left edge. Example: a 100-pixel cell with no text places
                            // it 100/2-8 = 42 pixels in. Vertically it is centred the same way.
                            var haveHeaderText = !string.IsNullOrEmpty(tableColumn.HeaderText);

                            tableColumn.CheckBoxInHeaderRect.X = cellDisplayRect.X + (haveHeaderText ? 0 : cellDisplayRect.Width / 2 - 8);
                            tableColumn.CheckBoxInHeaderRect.Y = cellDisplayRect.Y + cellDisplayRect.Height / 2 - 8;
                            tableColumn.CheckBoxInHeaderRect.Width = 16;
                            tableColumn.CheckBoxInHeaderRect.Height = 17;

                            // The checkbox bounds stay on the column after drawing.
                            BusinessLayer.Utils.DrawBrushPrimitives.DrawCheckBox(gr, tableColumn.CheckBoxInHeaderRect, tableColumn.CheckBoxInHeaderState, false, false, RenderCheckBoxResources);

                            // Text follows the checkbox only if the cell is wider than the
                            // checkbox plus 5 pixels. The text area then starts after the 16-pixel
                            // box and loses that much width.
                            if (haveHeaderText && cellDisplayRect.Width > tableColumn.CheckBoxInHeaderRect.Width + 5)
                            {
                                var rectangle = cellDisplayRect;
                                rectangle.X += tableColumn.CheckBoxInHeaderRect.Width;
                                rectangle.Width -= tableColumn.CheckBoxInHeaderRect.Width;
                                gr.DrawString(tableColumn.HeaderText, drawnFont, fontBrush, rectangle, SF);
                            }
                        }
                        else
                        {
                            // With no header checkbox, the column keeps no checkbox bounds from an
                            // earlier draw.
                            tableColumn.CheckBoxInHeaderRect = Rectangle.Empty;

                            // Draw sort rule icon
                            if (this.AllowSorting && sortIndex == tableColumn.Index)
                            {
                                // Only the column matching sortIndex gets the caret, in the theme
                                // accent colour: up when Asc is set, down otherwise.
                                var _brush = new SolidBrush(Plugins.Application.Instance.Themes.SelectedTheme.AccentColor);
                                if (IsFocused && tableColumn.SortingRect.Contains(lastPointMove))
                                {
                                    if (!isLeftMouseButtonPressed)
                                        gr.DrawString(Asc ? IconFont.CaretUp : IconFont.CaretDown, GlyphsFont, _brush, cellDisplayRect.X, cellDisplayRect.Top + 2);
                                    else
                                        gr.DrawString(Asc ? IconFont.CaretUp : IconFont.CaretDown, GlyphsFont, _brush, cellDisplayRect.X, cellDisplayRect.Top + 2);
                                }
                                else
                                {
                                    gr.DrawString(Asc ? IconFont.CaretUp : IconFont.CaretDown, GlyphsFont, _brush, cellDisplayRect.X, cellDisplayRect.Top + 2);
                                }
                                // The caret takes 15 pixels at the left of the text area, so the
                                // header text shifts right past it.
                                cellDisplayRect.X += 15;
                                cellDisplayRect.Width -= 15;
                            }

                            // Draw filter icon
                            if (this.AllowFilter && tableColumn.AllowFiltering)
                            {
                                // The filter icon shows on a hovered header or an active filter.
                                // If the text plus the icon then do not fit, the text loses 14
                                // pixels on the right and is left-aligned. FilterRect.Width here
                                // is the value set during the previous draw, because it is only
                                // updated in the grid pass below.
                                if (tableColumn.HeaderDisplayRect.Contains(lastPointMove) || tableColumn.UseFiltering)
                                {
                                    if (cellDisplayRect.Width < sizeF.Width + tableColumn.FilterRect.Width)
                                    {
                                        cellDisplayRect.Width -= 14;
                                        SF = StringFormatLeftCenter;
                                    }
                                }
                            }

                            // Draw column header text
                            if (cellDisplayRect.Width > 5)
                            {
                                // Text is drawn only while more than 5 pixels remain after the
                                // icons have taken their room.
                                gr.DrawString(tableColumn.HeaderText, drawnFont, fontBrush, cellDisplayRect, SF);  // Рисуем заголовок
                            }
                        }
                    }
                }
                else
                {
                    // Without headers the rectangle keeps its X and width for cell layout but has
                    // zero height.
                    tableColumn.HeaderDisplayRect.Height = 0;
                    tableColumn.CheckBoxInHeaderRect = Rectangle.Empty;
                }

                // DRAWING CELL
                if (tableColumn.BackColorBrush != null)
                {
                    // Column stripe below the header. It is shifted 1 pixel right for grid types
                    // that draw vertical lines; None and Horizontal use no shift.
                    var extraSpace = 1;
                    if (ShowGrid == TableGridType.None || ShowGrid == TableGridType.Horizontal)
                        extraSpace = 0;
                    // With headers the stripe starts one row down and is table_height - RowHeight
                    // tall; without headers it covers the full table height.
                    if (ShowHeaders)
                        gr.FillRectangle(tableColumn.BackColorBrush, tableColumn.HeaderDisplayRect.X + extraSpace, tableColumn.HeaderDisplayRect.Y + RowHeight, tableColumn.HeaderDisplayRect.Width, table_height - RowHeight);
                    else
                        gr.FillRectangle(tableColumn.BackColorBrush, tableColumn.HeaderDisplayRect.X + extraSpace, tableColumn.HeaderDisplayRect.Y, tableColumn.HeaderDisplayRect.Width, table_height);  // Цвет фона под него
                }

                // width
                cr_current += now_drawing_column_x;
            }
            // Body rows start below the header, or at Y 1 when headers are hidden.
            _now_drawing_row_index = this.ShowHeaders ? RowHeight : 1;

            // BODY ROWS
            int firstScrolledRow = this.GetFirstScrolledRow();
            // Every row is first marked not displayed. Only rows reached by the loop below are set
            // back, so rows scrolled out of view end up false.
            for (int r = 0; r < this.rows.Count; r++)
                this.rows[r].IsDisplayed = false;

            // temp storage for drawn group rows
            var drawnGroupRows = new List<TableGroupRow>();
            // Rows are drawn only when at least one visible column exists.
            if (lastColumn2 != null)
            {
                // Parity flag flipped for each drawn row, group rows included, so alternate
                // colouring follows on-screen order rather than list index; the first drawn row
                // gets true.
                bool temporaryAddition = false;
                // Starts at the first scrolled row; rows above it are not laid out on this draw.
                for (int r = firstScrolledRow; r < this.rows.Count; r++)
                {
                    // Each row lays out its cells from the same scrolled starting X as the header.
                    cr_current = -this.SHIFT;
                    var rowI = this.rows[r];
                    TableGroupRow groupRowI = rowI as TableGroupRow;

                    // Hidden rows, rows collapsed by grouping, rows filtered out by search, and
                    // data rows without an item are skipped. They get zero width and do not flip
                    // the parity flag.
                    if (!rowI.Visible || !rowI.VisibleByGrouping || (rowI.item == null && groupRowI == null) || !rowI.VisibleBySearching)
                    {
                        rowI.DisplayRectangle.Width = 0;
                        continue; // skip non visible rows
                    }

                    // Every row has different background
                    temporaryAddition = !temporaryAddition;

                    // The row spans tableWidth under Autosize; otherwise it spans the summed
                    // column width plus 1 pixel. Example: cr_subtract 640 gives a row width of
                    // 641.
                    rowI.DisplayRectangle = new Rectangle(0, _now_drawing_row_index, (Autosize ? tableWidth - 1 : (int)cr_subtract) + 1, RowHeight);
                    // Rows reached here are marked displayed, including one cut off at the bottom.
                    rowI.IsDisplayed = true;

                    // Check if the row is entirely displayed
                    if (rowI.DisplayRectangle.Top + 1 <= scrollHeight)
                        displayRows.Add(rowI);

                    // если это группировка - рисуем и всё
                    // Если это данные - рисуем данные
                    if (groupRowI != null)
                    {
                        // Group rows only reserve their slot here. Their fill, caret, values and
                        // editors are painted later in the group-row pass, after the grid lines.
                        // The scrollHeight stop check runs only after data rows, so consecutive
                        // group rows can continue past the bottom.
                        drawnGroupRows.Add(groupRowI);
                        _now_drawing_row_index += RowHeight;
                        // group row is done
                    }
                    else
                    {
                        // drawing row background
                        bool temporaryContains = this.checkedList.Contains(rowI.item.ItemId);
                        // A checked row gets the active fill only in the Click,
                        // OnlyOneSelectedLine and AlwaysSelect modes; other modes keep normal
                        // colouring.
                        if (temporaryContains && (this.ApplyCheckedColorLine == TableSelectionType.Click || this.ApplyCheckedColorLine == TableSelectionType.OnlyOneSelectedLine || this.ApplyCheckedColorLine == TableSelectionType.AlwaysSelect))
                            gr.FillRectangle(_brush_Row_Actived, rowI.DisplayRectangle);
                        else
                        {
                            // Row overrided background
                            if (rowI.BackColorBrush != null)
                            {
                                // A row's own brush wins over alternate colouring. The alternate
                                // brush paints only rows whose parity flag is true.
                                gr.FillRectangle(rowI.BackColorBrush, rowI.DisplayRectangle);
                            }
                            else
                                // Alternative row coloring, may be overrided for myself by rowI.BackColorBrush
                                if (this.UseAlternativeRowColoring & temporaryAddition)
                                gr.FillRectangle(_brush_Row_Alternative, rowI.DisplayRectangle);
                        }

                        // Row background drawing support
                        BackgroundDrawRowBackgroundRouter?.Invoke(gr, rowI, temporaryContains);

                        // The cell pass walks the same column list as the header, so the frozen
                        // column's cells are painted last, on top.
                        for (int c = 0; c < columnsToDraw.Count; c++)
                        {
                            TableColumn tableColumn = columnsToDraw[c];
                            if (tableColumn == null) continue;
                            if (!tableColumn.visible) continue;
                            if (tableColumn.Hidden) continue;
                            if (tableColumn.Index >= rowI.cells.Count) continue; // ATTENTION! SKIP CASE WHERE WE DO NOT KNOW ABOUT COLUMN BUT ALREADY REQUEST IT!
                            // cell
                            TableCell cell = rowI.cells[tableColumn.Index];

                            // text formatting rectangle
                            cellDisplayRect.X = (int)Math.Round(cr_current + _cellSpace);
                            // The text area sits inside the cell, inset by _cellSpace from the
                            // left edge.
                            cellDisplayRect.Y = _now_drawing_row_index;

                            // Width follows the header rounding: fixed columns use their raw
                            // width, others their rounded scaled width, both less 2*_cellSpace.
                            if (tableColumn.FixedWidth)
                                cellDisplayRect.Width = (int)tableColumn.Width - 2 * _cellSpace;
                            else
                                cellDisplayRect.Width = (int)Math.Round(tableColumn.Width * columnResizeCoeff) - 2 * _cellSpace;

                            if (tableColumn == lastColumn2) // necessary indent for last column according to GDI+ architecture
                                cellDisplayRect.Width -= 4;

                            // cell rectangle for backgroud drawing
                            rowRectangle.X = (int)Math.Round(cr_current);
                            // rowRectangle holds the unpadded cell bounds used for backgrounds and
                            // controls.
                            rowRectangle.Y = (int)_now_drawing_row_index;

                            if (tableColumn.FixedWidth)
                                rowRectangle.Width = (int)tableColumn.Width;
                            else
                                rowRectangle.Width = (int)Math.Round(tableColumn.Width * columnResizeCoeff);

                            // Rectangle is a value type, so this stored copy keeps the X computed
                            // from cr_current even when the frozen-column branch below moves
                            // rowRectangle to 0.
                            cell.DisplayRectangle = rowRectangle;   // Save cell rectangle for filtering in the future and for identifying the cell for clicking on it

                            // Frozen column cells are pinned to X 0, matching the header.
                            if (tableColumn == this.LeftFreezedColumn)     // it is left freeze column
                            {
                                cellDisplayRect.X = 0;
                                rowRectangle.X = 0;
                            }

                            // Освобождать FontBrush - нельзя
                            SolidBrush fontBrush = temporaryAddition && this.UseAlternativeRowColoring ? _brush_Font1 : _brush_Font2;
                            // Foreground precedence: the active font for checked rows in the
                            // highlighting modes, then the cell, row and column brushes. If none
                            // is set, the parity-based default brush is kept.
                            if (temporaryContains && (this.ApplyCheckedColorLine == TableSelectionType.Click || this.ApplyCheckedColorLine == TableSelectionType.OnlyOneSelectedLine || this.ApplyCheckedColorLine == TableSelectionType.AlwaysSelect))
                            {
                                fontBrush = _brush_Row_Font_Actived;
                            }
                            // if cell has indivitual foreground
                            else if (cell.ForeColorBrush != null)
                            {
                                fontBrush = cell.ForeColorBrush;
                            }
                            // if row has indivitual foreground
                            else if (rowI.ForeColorBrush != null)
                            {
                                fontBrush = rowI.ForeColorBrush;
                            }
                            // else if column has indivitual foreground
                            else if (tableColumn.ForeColorBrush != null)
                            {
                                fontBrush = tableColumn.ForeColorBrush;
                            }

                            // Unchecked rows, or mode None, take the cell's brush first. Failing
                            // that, alternate rows get the column brush painted 1 pixel right, and
                            // the frozen column gets the table background. On checked rows only
                            // the frozen column is repainted in the active colour, because the row
                            // fill already covers the rest.
                            SolidBrush needBackBrush = null;

                            if (!temporaryContains || this.ApplyCheckedColorLine == TableSelectionType.None)
                            {
                                if (cell.BackColorBrush != null)
                                    needBackBrush = cell.BackColorBrush;
                                // Цвет фона записи
                                else if (this.UseAlternativeRowColoring & temporaryAddition && tableColumn.BackColorBrush != null) // Применяем раскраску строк?
                                {
                                    // The shift avoids painting the first pixel of the cell; X is
                                    // restored so the later frozen-column fill and controls use
                                    // the unshifted bounds.
                                    rowRectangle.X += 1;
                                    gr.FillRectangle(tableColumn.BackColorBrush, rowRectangle);
                                    rowRectangle.X -= 1;
                                }
                                else if (tableColumn == this.LeftFreezedColumn)    // it is left freeze column
                                    needBackBrush = backColorBrush;
                            }
                            else if (tableColumn == this.LeftFreezedColumn)    // it is left freeze column
                                needBackBrush = _brush_Row_Actived;

                            if (needBackBrush != null)
                                gr.FillRectangle(needBackBrush, rowRectangle);

                            // Text and controls are drawn only when the padded text area is wider
                            // than 5 pixels.
                            if (cellDisplayRect.Width > 5)
                            {
                                // Alignment precedence: the cell's format, then the column's, then
                                // right-aligned for numeric sort columns, else left.
                                StringFormat SF = StringFormatLeftCenter;
                                if (cell.contentSF != null)         // инд. позиционирование ячейки
                                    SF = cell.contentSF;
                                else if (tableColumn.contentSF != null)    // инд. поз. столбца
                                    SF = tableColumn.contentSF;
                                else if (tableColumn.SortRule == AdvancedDataGridViewTextBoxColumnSortRule.Numeric)
                                    SF = StringFormatRightCenter;

                                // The chosen StringFormat object is modified in place, so this
                                // 20-unit tab stop stays set on it after the draw.
                                SF.SetTabStops(0, new float[] { 20f });

                                // Font precedence: cell, then column, then the theme font taken at
                                // the top.
                                var drawingCell_font = cell.Font ?? tableColumn.Font ?? defaultFont;
                                // With grouping active, the first drawn non-fixed column indents
                                // its text by 17 pixels when groups can collapse and 6 otherwise.
                                // Example: a 100-pixel area starting at 5 becomes 83 pixels
                                // starting at 22.
                                if (fGroupIndex != -1 && c == 0 && !tableColumn.FixedWidth)
                                {
                                    if (AllowCollapseGroupRows)
                                    {
                                        cellDisplayRect.X += 17;
                                        cellDisplayRect.Width -= 17;
                                    }
                                    else
                                    {
                                        cellDisplayRect.X += 6;
                                        cellDisplayRect.Width -= 6;
                                    }
                                }

                                // Editable cells with editing info go down this branch. If
                                // IsDrawControl is false, nothing is drawn in the cell.
                                if (!cell.ReadOnly && cell.QuickTableEditingInfo != null)
                                {
                                    if (cell.QuickTableEditingInfo.IsDrawControl)
                                    {
                                        // A 13-pixel box is centred using a 14-pixel allowance;
                                        // Value is unboxed to bool. Example: a 100-pixel area
                                        // places it (100-14)/2 = 43 pixels in.
                                        if (cell.QuickTableEditingInfo.ControlType == ControlType.CheckBox && cell.Value != null)
                                            BusinessLayer.Utils.DrawBrushPrimitives.DrawCheckBox(gr, new Rectangle(cellDisplayRect.X + (cellDisplayRect.Width - 14) / 2, cellDisplayRect.Y + (cellDisplayRect.Height - 14) / 2, 13, 13), (((bool)cell.Value) ? CheckState.Checked : CheckState.Unchecked), temporaryContains, rowRectangle.Contains(this.lastPointMove), RenderCheckBoxResources);
                                        else if (cell.QuickTableEditingInfo.ControlType == ControlType.Link && cell.Value != null) // render link
                                        {
                                            // The link is measured, its rectangle (text width plus
                                            // 2) is aligned by the format, and the result is
                                            // stored as zone 0 in a fresh CellZones dictionary on
                                            // each draw. Example: 100-pixel cell, 40-pixel text
                                            // gives width 42 and padding 58, so centring adds 29.
                                            Font font_cell_v2 = drawingCell_font;

                                            // measure string
                                            cell.QuickTableEditingInfo.CellZones = new Dictionary<int, Rectangle>();
                                            SizeF stringLink = gr.MeasureString(cell.FormattedValue, drawingCell_font);
                                            Rectangle linkRectangle = new Rectangle(cellDisplayRect.X, cellDisplayRect.Y, (int)stringLink.Width + 2, cellDisplayRect.Height);

                                            int xPadding = cellDisplayRect.Width - linkRectangle.Width;
                                            if (SF.Alignment == StringAlignment.Center)
                                                linkRectangle.X += xPadding / 2;
                                            else if (SF.Alignment == StringAlignment.Far)
                                                linkRectangle.X += xPadding;

                                            cell.QuickTableEditingInfo.CellZones[0] = linkRectangle;

                                            // Hover underlines the link only when it is not
                                            // disabled.
                                            bool isHovered = !cell.QuickTableEditingInfo.IsDisabled && linkRectangle.Contains(lastPointMove);
                                            if (isHovered)
                                                font_cell_v2 = new Font(drawingCell_font, FontStyle.Underline);

                                            // Colour comes from the style dictionary: selected or
                                            // normal row, crossed with disabled, hovered or plain.
                                            if (temporaryContains)
                                            {
                                                if (cell.QuickTableEditingInfo.IsDisabled)
                                                    gr.DrawString(cell.FormattedValue, font_cell_v2, new SolidBrush(QuickTableStyleDictionary.SelectedFontDisabled), linkRectangle, SF);
                                                else
                                                    if (isHovered)
                                                    gr.DrawString(cell.FormattedValue, font_cell_v2, new SolidBrush(QuickTableStyleDictionary.SelectedFontHovered), linkRectangle, SF);
                                                else
                                                    gr.DrawString(cell.FormattedValue, font_cell_v2, new SolidBrush(QuickTableStyleDictionary.SelectedFontNormal), linkRectangle, SF);
                                            }
                                            else
                                                if (cell.QuickTableEditingInfo.IsDisabled)
                                                gr.DrawString(cell.FormattedValue, font_cell_v2, new SolidBrush(QuickTableStyleDictionary.FontDisabled), linkRectangle, SF);
                                            else
                                                if (isHovered)
                                                gr.DrawString(cell.FormattedValue, font_cell_v2, new SolidBrush(QuickTableStyleDictionary.FontHovered), linkRectangle, SF);
                                            else
                                                gr.DrawString(cell.FormattedValue, font_cell_v2, new SolidBrush(QuickTableStyleDictionary.FontNormal), linkRectangle, SF);
                                        }
                                        else if (cell.QuickTableEditingInfo.ControlType == ControlType.Button)
                                        {
                                            // The button is inset from the full cell: 1 pixel
                                            // left, 2 top, 3 narrower and 6 shorter. Example: a
                                            // 100x20 cell gives a 97x14 button.
                                            Rectangle butRec = new Rectangle(rowRectangle.Left + 1, rowRectangle.Top + 2, rowRectangle.Width - 3, rowRectangle.Height - 6);
                                            this.DrawButton(gr, cell.QuickTableEditingInfo, rowRectangle, temporaryContains, drawingCell_font, cell.FormattedValue, SF, butRec);
                                        }
                                        else if (cell.QuickTableEditingInfo.ControlType == ControlType.Histogram)
                                        {
                                            // Value is cast straight to double. The bar width is
                                            // value / MaxValue of the cell width; example: 25 of
                                            // 100 in an 80-pixel cell gives 20 pixels. No text is
                                            // drawn for histograms.
                                            double value_b = (double)cell.Value;
                                            TableHistogramItemInfo tableHistogramItemInfo_cell = cell.QuickTableEditingInfo.TableHistogramItemInfo;

                                            var barRectangle = rowRectangle;
                                            barRectangle.Width = (int)(value_b * rowRectangle.Width / tableHistogramItemInfo_cell.MaxValue);

                                            // Right orientation anchors the bar to the right edge
                                            // of the cell.
                                            if (tableHistogramItemInfo_cell.Orientation == TableHistogramItemOrientation.Right)
                                                barRectangle.X += rowRectangle.Width - barRectangle.Width;

                                            gr.FillRectangle(tableHistogramItemInfo_cell.brBackColor, barRectangle);
                                        }
                                        else
                                        {
                                            // Other control types draw their text in an underlined
                                            // font, taken from the cell, the column, the table, or
                                            // finally the base font.
                                            Font font = cell.UnderlinedFont ?? tableColumn.UnderlinedFont ?? this.UnderlinedFont ?? Font;
                                            gr.DrawString(cell.FormattedValue, font, fontBrush, cellDisplayRect, SF);
                                        }
                                    }
                                }
                                else
                                {
                                    if (ShowTooltipForCell)
                                    {
                                        // The text is measured with a 100000 width, so it does not
                                        // wrap; the flag is true when its natural width fits the
                                        // text area.
                                        cell.ValueFittedInRectangle = (gr.MeasureString(cell.FormattedValue, drawingCell_font, 100000, SF).Width <= cellDisplayRect.Width);
                                    }

                                    // A table-level drawing callback takes precedence over the
                                    // column renderer, and only one of the two runs. Either may
                                    // set Handled to suppress the default text.
                                    if (this.BackgroundDoubleDrawCellRouter != null)
                                    {
                                        TableDrawingCellEventArgs args = new TableDrawingCellEventArgs(this, rowI.item, tableColumn.Index, cell, drawingCell_font, SF, fontBrush, this.checkedList.Contains(rowI.item.ItemId));
                                        this.BackgroundDoubleDrawCellRouter(gr, args);
                                        if (!args.Handled)
                                            gr.DrawString(cell.FormattedValue, drawingCell_font, fontBrush, cellDisplayRect, SF);
                                    }
                                    else
                                    if (tableColumn.QuickTableColumnRenderer != null)
                                    {
                                        TableDrawingCellEventArgs args = new TableDrawingCellEventArgs(this, rowI.item, tableColumn.Index, cell, drawingCell_font, SF, fontBrush, this.checkedList.Contains(rowI.item.ItemId));
                                        tableColumn.QuickTableColumnRenderer.DrawCell(gr, args);
                                        if (!args.Handled)
                                            gr.DrawString(cell.FormattedValue, drawingCell_font, fontBrush, cellDisplayRect, SF);
                                    }
                                    else
                                        gr.DrawString(cell.FormattedValue, drawingCell_font, fontBrush, cellDisplayRect, SF);
                                }
                            }
                            // Advances by the unrounded scaled width, the same amount the header
                            // pass used, so cell X matches HeaderDisplayRect X.
                            cr_current += tableColumn.Width * (tableColumn.FixedWidth ? 1 : columnResizeCoeff);
                        }
                        _now_drawing_row_index += RowHeight;

                        // Stops once the next row's top plus 1 reaches scrollHeight. Example:
                        // scrollHeight 200, RowHeight 20, headers on draws rows at 20 to 180;
                        // after that the index is 200 and 201 >= 200 stops the loop. Those 9 rows
                        // match the 9 slots from the scrollbar check.
                        if (_now_drawing_row_index + 1 >= scrollHeight)
                            break;
                    }
                }
            }

            //////////////////////////////////////////////
            // Draw gird lines for headers
            for (int c = 0; c < columnsToDraw.Count; c++)
            {
                // Second column pass: places the sort and filter hit areas and draws vertical
                // lines, using the rectangles set in the header pass.
                var tableColumn = columnsToDraw[c];
                if (tableColumn == null) continue;
                if (!tableColumn.visible) continue;
                if (tableColumn.Hidden) continue;

                Rectangle displayRect = tableColumn.HeaderDisplayRect;
                // The copy is pinned at X 0 for the frozen column, matching the header and its
                // cells.
                if (tableColumn == this.LeftFreezedColumn) displayRect.X = 0; // it is left freeze column

                // sort icon
                if (AllowSorting && _activeMovement == TableMovingType.None)
                {
                    // The 19x19 sort area is updated only while no drag is active, so during a
                    // drag the last placement remains.
                    tableColumn.SortingRect.X = displayRect.X - 2;
                    tableColumn.SortingRect.Y = displayRect.Top - 1;
                    tableColumn.SortingRect.Width = 19;
                    tableColumn.SortingRect.Height = 19;
                }

                // filtering icon
                if (!this.LockFilter && this.AllowFilter && _activeMovement == TableMovingType.None && tableColumn.AllowFiltering)
                {
                    // The filter rectangle hugs the header's right edge and is sized to the glyph.
                    // The icon is drawn only on a hovered header or an active filter.
                    SizeF filterSize = gr.MeasureString(IconFont.Filter, GlyphsFont);
                    tableColumn.FilterRect.X = tableColumn.HeaderDisplayRect.Right - (int)filterSize.Width;
                    tableColumn.FilterRect.Y = tableColumn.HeaderDisplayRect.Top + 2;
                    tableColumn.FilterRect.Width = (int)filterSize.Width;
                    tableColumn.FilterRect.Height = (int)filterSize.Height;

                    if (tableColumn.HeaderDisplayRect.Contains(lastPointMove))
                    {
                        var _brush = new SolidBrush(Plugins.Application.Instance.Themes.SelectedTheme.AccentColor);
                        gr.DrawString(IconFont.Filter, GlyphsFont, _brush, tableColumn.FilterRect, StringFormatLeftCenter);
                    }
                    else if (tableColumn.UseFiltering)
                    {
                        var _brush = new SolidBrush(Plugins.Application.Instance.Themes.SelectedTheme.AccentColor);
                        gr.DrawString(IconFont.Filter, GlyphsFont, _brush, tableColumn.FilterRect, StringFormatLeftCenter);
                    }
                }

                // Vertical lines run to the shorter of table height and viewport height. They stop
                // at the header height when grid is None, and run the full control height when the
                // bottom line is skipped.
                int linesHeight = Math.Min(table_height, scrollHeight);
                if (ShowGrid == TableGridType.None)
                    linesHeight = RowHeight;

                if (ScipDrawingBottomTableLine)
                    linesHeight = this.Height;

                // Columns whose right edge lies inside the frozen area get no lines, so lines of
                // scrolled columns do not cross the frozen column.
                if (displayRect.Right > freezeColumnRight_2) // not under left freeze area
                {
                    // Grid lines are drawn for the Vertical and All types. Under Autosize the last
                    // column's line is omitted because it meets the table edge.
                    if (this.ShowGrid == TableGridType.Vertical || this.ShowGrid == TableGridType.All)
                        if ((tableColumn != lastColumn2 || !Autosize))
                            gr.DrawLine(gridColorPen, displayRect.Right, 0, displayRect.Right, linesHeight - 1);
                    // The header separator is drawn for every column outside the frozen area,
                    // limited to the header height.
                    gr.DrawLine(DrawHeaderBorder, displayRect.Right, 0, displayRect.Right, displayRect.Height - 1);
                }
            }

            // This code draws grid lines for headers
            _now_drawing_row_index = this.ShowHeaders ? 0 : 1;
            // Horizontal lines sit 1 pixel above each row boundary, counted from the top
            // regardless of scrolling.
            if (ShowGrid != TableGridType.None && lastColumn2 != null)
            {
                // Draws num_1+1 lines, one per boundary including the bottom one. Example: 5 rows
                // with headers gives 7 lines at Y -1, 19, 39 and so on for RowHeight 20.
                int num_1 = numberOfRows + (ShowHeaders ? 1 : 0);
                bool horizontalGridEnabled = ShowGrid == TableGridType.Horizontal || ShowGrid == TableGridType.All;
                for (int i = 0; i <= num_1; ++i) // gor gridlines +1 row
                {
                    // The top line and the line under the header appear for every grid type; the
                    // rest only for Horizontal or All.
                    if (i == 0 || i == (ShowHeaders ? 1 : 0))
                        gr.DrawLine(gridColorPen, 0, _now_drawing_row_index - 1, ContentSizeWidth, _now_drawing_row_index - 1);
                    else
                        if (horizontalGridEnabled)
                        gr.DrawLine(gridColorPen, 0, _now_drawing_row_index - 1, ContentSizeWidth, _now_drawing_row_index - 1);// основная линия

                    _now_drawing_row_index += RowHeight;
                }

                // This code draws the bottom line of the table
                if (ShowGrid == TableGridType.Vertical && !ScipDrawingBottomTableLine)
                {
                    // For the Vertical type the index steps back to the last boundary, and a
                    // bottom line is drawn across the table width.
                    _now_drawing_row_index -= RowHeight;
                    gr.DrawLine(gridColorPen, 0, _now_drawing_row_index, Autosize ? tableWidth : (int)cr_subtract, _now_drawing_row_index);
                }
            }
            else
            {
                // Without grid lines, only a top border is drawn over the header.
                if (ShowHeaders)
                    gr.DrawLine(DrawHeaderBorder, 0, 0, tableWidth, 0);
            }

            ////////////////////////////////////////////////////////////////////
            // DRAWING COLUMN GROUPS FOR GROUP ROWS
            for (int rI = 0; rI < drawnGroupRows.Count; rI++)
            {
                // Group rows are painted after the grid lines, so their fills cover them.
                TableGroupRow rowI = drawnGroupRows[rI];
                string text = rowI.GroupValue;

                // Text precedence: the counter callback, then for integer grouping the first
                // child's formatted cell, then the localized Undefined label for empty values.
                if (ShowGroupRowThroughCounter != null)
                    text = ShowGroupRowThroughCounter(text); // group row text counter
                else if (fGroupIndex != -1 && ColumnDefinitions[fGroupIndex].ColumnType == TableComparingType.Int && rowI.ChildRows.Count > 0)
                    text = rowI.ChildRows[0].cells[fGroupIndex].FormattedValue; // bugfix for int grouping
                else if (string.IsNullOrEmpty(text))
                    text = TableLocalizationKeys.Undefined.GetLocalizationString();

                // The hover highlight is used only when groups can be collapsed.
                bool displayRectangleContains = rowI.DisplayRectangle.Contains(lastPointMove);
                if (displayRectangleContains && AllowCollapseGroupRows)
                    gr.FillRectangle(_brush_GroupActive, rowI.DisplayRectangle);
                else
                    gr.FillRectangle(_brush_Group, rowI.DisplayRectangle);

                // draw upper border
                if (this.DrawGroupRowBorder)
                    gr.DrawLine(_pen_GroupRowBorder, rowI.DisplayRectangle.X, rowI.DisplayRectangle.Y, rowI.DisplayRectangle.Right, rowI.DisplayRectangle.Y);

                // The caret sits in a 10-pixel slot, 3 pixels in and 1 pixel down from the row's
                // corner.
                Rectangle rect = rowI.DisplayRectangle;
                rect.Width = 10;
                rect.X += 3;
                rect.Y += 1;

                // The caret and the group name share this brush, so both switch to the active
                // colour on hover.
                Brush brushWithPlusMinus = displayRectangleContains ? fontBrush_PlusMinusActive : fontBrush_PlusMinus;
                if (AllowCollapseGroupRows && this.DrawGroupRowBorder) // draw indent symbol only when we draw group rows
                {
                    if (rowI.Expanded)
                        gr.DrawString(IconFont.CaretDown, Plugins.Resources.Fonts.IconsFont10, brushWithPlusMinus, rect.Location.X, rect.Location.Y + 2);
                    else
                        gr.DrawString(IconFont.CaretRight, Plugins.Resources.Fonts.IconsFont10, brushWithPlusMinus, rect.Location.X, rect.Location.Y + 2);
                }

                // Drawing childs
                for (int child = 0; child < this.Grouping.Count; ++child)
                {
                    // Draws values for each column index in Grouping. It skips freezedColumnIndex,
                    // which holds the first visible column from the previous draw, and uses idx
                    // for both orderedColumns and the row's cells.
                    int idx = this.Grouping[child];
                    if (idx == freezedColumnIndex) continue;
                    TableColumn tableColumn = this.orderedColumns[idx];
                    if (!tableColumn.visible) continue;
                    // Values use the header's X and width with no _cellSpace inset.
                    Rectangle drawRect = new Rectangle(tableColumn.HeaderDisplayRect.Left, rowI.DisplayRectangle.Y, tableColumn.HeaderDisplayRect.Width, RowHeight);

                    // Выравнивание
                    StringFormat sf = StringFormatLeftCenter;
                    // Alignment uses the column's totals format first, then right-aligned for
                    // numeric columns, else left.
                    if (tableColumn.totalContentSF != null)
                        sf = tableColumn.totalContentSF;
                    else if (tableColumn.SortRule == AdvancedDataGridViewTextBoxColumnSortRule.Numeric)
                        sf = StringFormatRightCenter;

                    // Шрифт
                    var font = defaultFont;
                    if (tableColumn.TotalFont != null)
                        font = tableColumn.TotalFont;
                    gr.DrawString(rowI.cells[idx].FormattedValue, font, groupRowFontBrush, drawRect, sf);
                }


                // DRAWING CUSTOM EDITORS FOR GROUP ROW
                try
                {
                    // Editors are keyed by column index. Any exception is logged and the remaining
                    // editors of this group row are skipped, while drawing the row continues.
                    foreach (var item in this.GroupRowCellsEditingInfo)
                    {
                        int idx = item.Key;
                        // proceed special callback
                        if (IsShownQuickTableEditingControlInFormatRouter != null)
                        {
                            // The callback can hide an editor for a specific group row and column.
                            if (!IsShownQuickTableEditingControlInFormatRouter(rowI, idx))
                                continue;
                        }

                        TableColumn tableColumn = this.orderedColumns[idx];
                        if (!tableColumn.visible) continue;

                        Rectangle displayCell = new Rectangle(tableColumn.HeaderDisplayRect.Left, rowI.DisplayRectangle.Y, tableColumn.HeaderDisplayRect.Width, RowHeight);
                        Font font = defaultFont;
                        if (tableColumn.TotalFont != null)
                            font = tableColumn.TotalFont;

                        // The button inset matches data cells: 1 left, 2 top, 3 narrower, 6
                        // shorter.
                        Rectangle butRec = new Rectangle(displayCell.Left + 1, displayCell.Top + 2, displayCell.Width - 3, displayCell.Height - 6);

                        object tag = null;
                        if (TagNeededByFormatRouter != null)
                        {
                            // The tag supplies the button caption or, cast to bool, the checkbox
                            // state.
                            tag = TagNeededByFormatRouter(rowI, idx);
                        }

                        // Only Button and CheckBox editors are drawn for group rows; other control
                        // types are passed over.
                        if (item.Value.ControlType == ControlType.Button)
                            DrawButton(gr, item.Value, displayCell, false, font, tag as string, StringFormatCenterCenter, butRec);
                        else if (item.Value.ControlType == ControlType.CheckBox)
                            BusinessLayer.Utils.DrawBrushPrimitives.DrawCheckBox(gr, new Rectangle(displayCell.X + (displayCell.Width - 14) / 2, displayCell.Y + (displayCell.Height - 14) / 2, 13, 13), (((bool)tag) ? CheckState.Checked : CheckState.Unchecked), false, displayCell.Contains(lastPointMove), RenderCheckBoxResources);
                    }
                }
                catch (Exception ex)
                {
                    Core.Instance.Loggers.Log(ex);
                }

                // Drawing group name
                Rectangle cellGroupName = rowI.DisplayRectangle;

                // Centred names span the row between equal indents of 20 pixels (collapsible) or
                // 9. Example: a 300-pixel row gives X 20 and width 260. Otherwise the rectangle is
                // sized to the measured text plus 5 pixels.
                if (this.GroupRowTextAlignment == TradingPlatform.PresentationLayer.Plugins.NativeHorizontalAlignment.Center)
                {
                    int indentPlusMinus = AllowCollapseGroupRows ? 20 : 9;
                    cellGroupName.X = indentPlusMinus;
                    cellGroupName.Width -= 2 * indentPlusMinus;
                }
                else
                {
                    SizeF sizeF = gr.MeasureString(text, this.Font);
                    cellGroupName.Width = (int)sizeF.Width + 5;
                    cellGroupName.X = AllowCollapseGroupRows ? 20 : 9;
                }

                // The name box is inset 2 pixels from the top and bottom of the row.
                cellGroupName.Y += 2;
                cellGroupName.Height -= 4;

                StringFormat SF = StringFormatLeftCenter;
                if (this.GroupRowTextAlignment == TradingPlatform.PresentationLayer.Plugins.NativeHorizontalAlignment.Center)
                {
                    SF = StringFormatCenter;
                }

                // Drawn last, so the name appears above the row fill, values and editors.
                BusinessLayer.Utils.DrawBrushPrimitives.DrawString(gr, text, this.Font, brushWithPlusMinus, null, cellGroupName, SF, TextShadowDirection.Themed);
            }

            // WARNING! В случае когда скрыты все заголовки последняя линия сетки для этого случая
            if (ShowGrid == TableGridType.None && ShowHeaders)
                gr.DrawLine(gridColorPen, 0, RowHeight - 1, tableWidth, RowHeight - 1);


            ////////////////////////////////////////////////////////////////////


            // Drawing Totals ROW
            // DRAWING ITOGO ROW
            cr_current = -this.SHIFT;
            // The totals row is drawn at the bottom of the viewport, 4 pixels higher when the
            // horizontal scrollbar shows. That flag still holds the previous draw's value because
            // it is recomputed further down.
            if (!IsIncludeTotalInScrollRender && this.ShowTotal)
            {
                int _itogo_row_row_idx = scrollHeight - (_isContentHorisontalScrollbarVisible ? 4 : 0);
                Rectangle itogo_rectangle = new Rectangle(0, _itogo_row_row_idx, ContentSizeWidth, RowHeight);
                if (this.totalBackColorBrush != null)
                    gr.FillRectangle(this.totalBackColorBrush, itogo_rectangle);

                // Walks sortedColumns rather than columnsToDraw, so the frozen column gets no
                // separate totals overlay.
                for (int c = 0; c < this.sortedColumns.Count; c++)
                {
                    TableColumn tableColumn = this.sortedColumns[c];
                    if (!tableColumn.visible) continue;
                    if (tableColumn.Hidden) continue;

                    if (tableColumn.showTotal)
                    {
                        // The cell's X follows the running offset and its width is the rounded
                        // scaled width.
                        Rectangle drawRect = new Rectangle((int)Math.Round(cr_current), _itogo_row_row_idx, (int)Math.Round(tableColumn.Width * columnResizeCoeff), RowHeight);

                        SolidBrush font_brush_itogo2 = null;
                        StringFormat SF = StringFormatLeftCenter;
                        // Alignment uses the column's totals format first, then right-aligned for
                        // numeric columns, else left.
                        if (tableColumn.totalContentSF != null) // Personal itogo in column
                            SF = tableColumn.totalContentSF;
                        else if (tableColumn.SortRule == AdvancedDataGridViewTextBoxColumnSortRule.Numeric) // Numeric Column
                            SF = StringFormatRightCenter;


                        // it is important to use overrided/personalized brush
                        // attention! do not dispose brush! this is object that lies inside Theme! dispose leads to crash
                        font_brush_itogo2 = _brush_Font2;
                        // The table-wide totals foreground brush replaces the default font brush
                        // when it is set.
                        if (this.totalForeColorBrush != null)
                            font_brush_itogo2 = this.totalForeColorBrush;

                        // personalized font
                        var font_draw_column = defaultFont;
                        if (tableColumn.TotalFont != null)
                            font_draw_column = tableColumn.TotalFont;

                        gr.DrawString(tableColumn.FormattedTotalValue, font_draw_column, font_brush_itogo2, drawRect, SF);
                    }
                    // Fixed columns advance by their raw width and others by the scaled width,
                    // keeping X in step with the header.
                    cr_current += tableColumn.FixedWidth ? tableColumn.Width : tableColumn.Width * columnResizeCoeff;
                }

                // We always want to draw the line below the itogo row
                gr.DrawLine(gridColorPen, 0, _itogo_row_row_idx, ContentSizeWidth, _itogo_row_row_idx);
            }

            // UX for active column resizing when resizing column
            // Adding a marker if the column is being dragged
            if (_activeMovement == TableMovingType.ColumnResize && ActiveColumnIndex != -1)
            {

                // While a column is being resized, a dashed accent line marks its current right
                // edge down to scrollHeight.
                Pen p = new Pen(Plugins.Application.Instance.Themes.SelectedTheme.AccentColor);
                p.Width = 1;
                p.DashStyle = DashStyle.Dash;
                gr.DrawLine(p, this.orderedColumns[ActiveColumnIndex].HeaderDisplayRect.Right, 0, this.orderedColumns[ActiveColumnIndex].HeaderDisplayRect.Right, scrollHeight);

                // Resets the horizontal offset when the horizontal bar (as of the previous draw)
                // was hidden, so the table does not stay shifted after the content fits.
                if (!_isContentHorisontalScrollbarVisible && this.SHIFT > 0)
                    this.SHIFT = 0;
            }

            // In Hover mode the row under the pointer gets a frame, but only when a border colour
            // is set.
            if (this.ApplyCheckedColorLine == TableSelectionType.Hover && lastMoveTestInfo != null && lastMoveTestInfo.RowIndex != -1 && BorderSelectedRowBrush != Color.Empty)
            {
                gr.DrawRectangle(_pen_SelectedRow, this.rows[lastMoveTestInfo.RowIndex].DisplayRectangle.X, this.rows[lastMoveTestInfo.RowIndex].DisplayRectangle.Y, this.rows[lastMoveTestInfo.RowIndex].DisplayRectangle.Width - 2, this.rows[lastMoveTestInfo.RowIndex].DisplayRectangle.Height);
            }

            // Draw Custom Cursor
            if (_activeMovement == TableMovingType.ColumnMoving && ActiveColumnIndex != -1)
            {
                // The column under the pointer, or -1 when no hit-test result exists yet.
                int standDisplayColumnIndex = -1;
                if (lastMoveTestInfo != null)
                    standDisplayColumnIndex = lastMoveTestInfo.ColumnIndex;

                // The ghost header and insertion marker appear only while the move would be valid.
                if (IsSwitchingColumnsValid(standDisplayColumnIndex, ActiveColumnIndex))
                {
                    Pen p = new Pen(Color.DarkGray);
                    p.DashStyle = DashStyle.Dash;

                    Pen p2 = new Pen(Plugins.Application.Instance.Themes.SelectedTheme.AccentColor);
                    p2.DashStyle = DashStyle.Dash;

                    SolidBrush _b = _brush_FillingDefault;

                    // The ghost follows the pointer by the stored _dy offset at the top of the
                    // table and has the dragged header's size.
                    Rectangle pasteRect = new Rectangle(lastPointMove.X + (int)_dy,
                    (int)0,
                    this.orderedColumns[ActiveColumnIndex].HeaderDisplayRect.Width,
                        this.orderedColumns[ActiveColumnIndex].HeaderDisplayRect.Height);

                    gr.FillRectangle(_b, pasteRect);
                    // The ghost is outlined in the accent colour over another column and in grey
                    // over its own position.
                    gr.DrawRectangle(standDisplayColumnIndex != ActiveColumnIndex ? p2 : p, pasteRect);

                    Font font_paste = defaultFont;
                    if (this.columns[ActiveColumnIndex].HeaderFont != null)
                        font_paste = this.orderedColumns[ActiveColumnIndex].HeaderFont;
                    SolidBrush brush_paste = fontBrush;

                    gr.DrawString(this.columns[ActiveColumnIndex].HeaderText, font_paste, brush_paste, pasteRect, StringFormatCenter);

                    // Draw marker for for column switching
                    p2.Width = 2;
                    // Picks the edge where the column would land. An adjacent right neighbour uses
                    // its right edge and an adjacent left neighbour its left edge; otherwise the
                    // left edge is used when the pointer is in the left half, the right edge when
                    // in the right half.
                    if (standDisplayColumnIndex != -1 && standDisplayColumnIndex != ActiveColumnIndex)
                    {
                        int _c_c = this.orderedColumns[standDisplayColumnIndex].HeaderDisplayRect.Right;

                        if (this.columns[standDisplayColumnIndex].DisplayIndex - this.orderedColumns[ActiveColumnIndex].DisplayIndex == 1) // перемещаем так, что стоим на месте - точка наехала на левый край ячейки для активной ячейки
                            _c_c = this.orderedColumns[standDisplayColumnIndex].HeaderDisplayRect.Right;
                        else if (this.columns[standDisplayColumnIndex].DisplayIndex - this.orderedColumns[ActiveColumnIndex].DisplayIndex == -1) // перемещаем так, что стоим на месте - точка наехала на правый край ячейки для активной ячейки
                            _c_c = this.orderedColumns[standDisplayColumnIndex].HeaderDisplayRect.Left;
                        else if (standDisplayColumnIndex > -1 && this.orderedColumns[standDisplayColumnIndex].HeaderDisplayRect.Right - lastPointMove.X > this.orderedColumns[standDisplayColumnIndex].HeaderDisplayRect.Width / 2)
                            _c_c = this.orderedColumns[standDisplayColumnIndex].HeaderDisplayRect.Left;

                        // A marker at X 0 is moved to 1 so the 2-pixel line stays visible at the
                        // surface edge.
                        if (_c_c == 0)
                        {
                            _c_c = 1;
                        }

                        // The marker runs from below the header to the bottom of the content.
                        gr.DrawLine(p2, _c_c, RowHeight, _c_c, ContentSizeHeight);
                    }
                }
            }

            // Draw Custom Cursor For moving (row by row)
            if (_activeMovement == TableMovingType.RowMoving)
            {
                // Target row from the last hit test; -1 covers the case where no data row is under
                // the pointer.
                int standDisplayColumnIndex = lastMoveTestInfo.RowIndex;
                if (standDisplayColumnIndex != -1      // we are handle rows not groups
                    && IsSwitchingRowsValid(this.ActiveRowIndex, standDisplayColumnIndex))
                {
                    Pen p2 = new Pen(Plugins.Application.Instance.Themes.SelectedTheme.AccentColor);
                    p2.DashStyle = DashStyle.Dash;
                    p2.Width = 2;
                    Rectangle displayRect = rows[standDisplayColumnIndex].DisplayRectangle;
                    // Moving up draws the marker on the target's top edge; moving down draws it on
                    // its bottom edge.
                    if (standDisplayColumnIndex < this.ActiveRowIndex)
                        gr.DrawLine(p2, displayRect.X, displayRect.Y, displayRect.Right, displayRect.Y);
                    else
                        gr.DrawLine(p2, displayRect.Left, displayRect.Bottom, displayRect.Right, displayRect.Bottom);
                }
            }
            // The hover edit frame applies only in the table zone, on a data row within range, and
            // while nothing is being dragged.
            if (this.lastMoveTestInfo != null && this.lastMoveTestInfo.Zone == TableZone.Table && this.lastMoveTestInfo.RowIndex != -1 && this.lastMoveTestInfo.ColumnIndex != -1 && this.lastMoveTestInfo.RowIndex < this.rows.Count && !(this.rows[this.lastMoveTestInfo.RowIndex] is TableGroupRow) && this._activeMovement == TableMovingType.None)
            {
                var cell = this.rows[this.lastMoveTestInfo.RowIndex].cells[this.lastMoveTestInfo.ColumnIndex];

                // Cells whose right edge, less 10 pixels, still lies inside the frozen area get no
                // frame.
                if (cell.DisplayRectangle.Right - 10 > freezeColumnRight_2)
                {
                    // Cell have no editing control - but column has
                    bool needDrawCustomEditSelection = (!this.ReadOnly && !cell.ReadOnly && cell.QuickTableEditingInfo != null && cell.QuickTableEditingInfo.ControlType != ControlType.CheckBox && cell.QuickTableEditingInfo.ControlType != ControlType.Link && cell.QuickTableEditingInfo.ControlType != ControlType.Button && !(cell.QuickTableEditingInfo.ControlType == ControlType.Histogram));
                    // A frame shows for editable cells whose control is not CheckBox, Link, Button
                    // or Histogram. It also shows when the column's ShowEditingRect is set and the
                    // cell is not read-only.
                    if (!needDrawCustomEditSelection && this.orderedColumns[this.lastMoveTestInfo.ColumnIndex].ShowEditingRect && !cell.ReadOnly)
                        needDrawCustomEditSelection = true;

                    if (needDrawCustomEditSelection)
                    {
                        // The frame is drawn in a fixed colour, 1 pixel in from the cell's left
                        // edge and 2 pixels smaller than the cell.
                        Pen p2 = new Pen(Color.FromArgb(7, 130, 160));
                        gr.DrawRectangle(p2, cell.DisplayRectangle.X + 1, cell.DisplayRectangle.Y, cell.DisplayRectangle.Width - 2, cell.DisplayRectangle.Height - 2);
                    }
                }
            }

            if (this.ReadOnly)
            {
                // Read-only tables get an accent-coloured border around the client area.
                gr.DrawRectangle(new Pen(Plugins.Application.Instance.Themes.SelectedTheme.AccentColor), ClientRectangle.X, ClientRectangle.Y, ClientRectangle.Width - 1, ClientRectangle.Height - 1);
            }

            // DRAWING VERTICAL SCROLL
            if (isVerticalScrollVisible && this.numberOfVisibleRows > 0)
            {
                // The track is 4 pixels wide, 3 pixels in from the right edge and below the
                // header. It ends above the horizontal bar when that bar was visible on the
                // previous draw.
                this.ScrollV.X = this.ContentSizeWidth - 4 - 3;
                this.ScrollV.Y = this.ShowHeaders ? RowHeight : 0;
                this.ScrollV.Width = 4;
                this.ScrollV.Height = (_isContentHorisontalScrollbarVisible ? this.ContentSizeHeight - this.ScrollH.Height - 1 : this.ContentSizeHeight) - (this.ShowHeaders ? RowHeight : 0);

                // The track length used for the thumb drops by minScrollVSize, the shortfall
                // carried over from the previous draw.
                double needBaseScrollVSize = this.ScrollV.Height - minScrollVSize + (_isContentHorisontalScrollbarVisible ? 1 : 0);
                double baseScrollVSize = needBaseScrollVSize;

                int totalRowsCount = this.numberOfVisibleRows;
                int potRowOffset = !IsIncludeTotalInScrollRender && ShowTotal ? 1 : 0;
                // Pixels per row, counting one extra slot for a totals row outside the scroll
                // area. Example: base 180 and 30 rows gives 6, so with first row 10, RowHeight 20
                // and headers on, the thumb Y is 60+20-1 = 79.
                var shortenTable = baseScrollVSize / (totalRowsCount + potRowOffset);
                this.ScrollVThumb.X = this.ScrollV.X - 1;
                this.ScrollVThumb.Y = (int)(shortenTable * (this.firstDisplayingRow)) + RowHeight - (this.ShowHeaders ? 1 : 21);
                this.ScrollVThumb.Width = this.ScrollV.Width + 1;

                double VHeight = shortenTable * this.maxDisplayedRowsCount;
                int VHeightInt = (int)VHeight;
                // The thumb is never shorter than 17 pixels, and the shortfall is carried to the
                // next draw so the enlarged thumb still fits the track. Example: 1.8 px per row ×
                // 9 rows = 16.2 gives a shortfall of 0.8 and a thumb of 17. An infinite VHeight
                // leaves the shortfall at 0.
                this.minScrollVSize = VHeightInt <= 17 && !double.IsInfinity(VHeight) ? 17d - VHeight : 0;
                this.ScrollVThumb.Height = VHeightInt < 17 ? 17 : VHeightInt;


                // Drawing scroll area
                if (!this.HideScrollBar && needBaseScrollVSize > 17)
                {
                    // The track background is drawn only while the fade transparency is above
                    // zero; the thumb is drawn in either case.
                    if (ScrollV_Backcolor.CurrentScrollTransparency > 0)
                        DrawScrollBar.DrawScrollBackground(gr, ScrollV, 255);

                    DrawScrollBar.DrawVerticalScroll(gr, ScrollVThumb, DrawScrollBar.ScrollState.Default, this.ScrollV_Backcolor.CurrentScrollTransparency);

                }
            }
            else
            {
                this.ScrollV.Width = 0; // to prevent click handling
                this.ScrollVThumb.Width = 0; // to prevent click handling
            }


            // DRAWING HORISONTAL SCROLL
            _isContentHorisontalScrollbarVisible = !this.Autosize && this.cr_subtract > tableWidth;

            // The horizontal bar shows only without Autosize, when the summed column width exceeds
            // tableWidth. The next draw reads this flag before recomputing it.
            if (_isContentHorisontalScrollbarVisible)
            {

                this.ScrollH.X = 0;
                this.ScrollH.Y = this.ContentSizeHeight - 4 - 1;
                // The bar stops short of the vertical bar when that bar is visible.
                this.ScrollH.Width = isVerticalScrollVisible ? ContentSizeWidth - this.ScrollV.Width - 1 : ContentSizeWidth;
                this.ScrollH.Height = 4;

                // Ratio of visible width to content width. Example: tableWidth 500 and content
                // 1000 give 0.5.
                num_step_move_h = tableWidth / cr_subtract;

                // Maps SHIFT to the thumb's X position. Example: tableWidth 500, content 1000
                // gives coefficient 0.505; SHIFT 200 puts the thumb at X 101, and its width is
                // 252-3 = 249.
                double coef_hdraw = (tableWidth + 5) / cr_subtract;
                this.ScrollHThumb.X = (int)(this.SHIFT * coef_hdraw);
                this.ScrollHThumb.Y = this.ScrollH.Y - 1;
                this.ScrollHThumb.Width = (int)(coef_hdraw * tableWidth) - 3;
                this.ScrollHThumb.Height = this.ScrollH.Height + 1;

                this.ScrollHButtonLeft = new Rectangle(this.ScrollH.X + 1, this.ScrollH.Y, 4, 4);

                // Width of the content that lies beyond the view, 500 in the example above.
                this.numoffset = (int)(this.cr_subtract - tableWidth);
                if (!this.HideScrollBar)
                {
                    DrawScrollBar.DrawScrollBackground(gr, ScrollH, 255);
                    // The thumb uses the hover style while the pointer is over the track or a drag
                    // is in progress.
                    if (this.ScrollH.Contains(this.lastPointMove) || this.horizontalDraggingScroll)
                    {
                        DrawScrollBar.DrawHorisontalScroll(gr, ScrollHThumb, DrawScrollBar.ScrollState.Hover);
                    }
                    else
                    {
                        DrawScrollBar.DrawHorisontalScroll(gr, ScrollHThumb, DrawScrollBar.ScrollState.Default);
                    }
                }
            }
            else
            {
                // Prevent click, key interaction
                this.ScrollH.Width = 0;
                this.ScrollHThumb.Width = 0;
            }

            // Draw Bottom Left Panel
            DrawBottomLeftPanel(gr);

            // These indices are kept for the next draw; freezedColumnIndex is read by the
            // group-row pass.
            if (lastColumn2 != null)
                this.lastColumnIndex = lastColumn2.index;
            if (firstColumn2 != null)
                this.freezedColumnIndex = firstColumn2.index;

            // Сохраняем видимые строки
            this.lastVisibleRows = displayRows;

            // Render Stop Message
            if (this.rows.Count == 0 || NoDataMode)
            {
                // The no-data message is drawn over the table when there are no rows or NoDataMode
                // is set.
                this.DrawNoData(gr, this.NoDataMessage, this.NoDataComment);
            }
            if (this.DrawTableBorder)
            {
                // An optional 1-pixel black border around the whole control.
                gr.DrawRectangle(new Pen(Color.FromArgb(0, 0, 0)), 0, 0, this.Width - 1, this.Height - 1);
            }

            // Draw palette tip
            if (AfterTableDrawedRouter != null)
            {
                // It is safe because it run in the same thread
                AfterTableDrawedRouter(this);
                // The after-draw callback runs once; it is cleared after the call, so it must be
                // set again to run on a later draw.
                AfterTableDrawedRouter = null;
            }

            // DRAWING FROZEN MARKER BUTTON
            if (!UseScrollFade && _isContentHorisontalScrollbarVisible)
                gr.FillRectangle(_brush_FreezeGridActive, new Rectangle(ContentSizeWidth - 4 - 1, ContentSizeHeight - 4 - 1, 4, 4));
        }
    }
}
