/*
 * Makes the comment column editable. A left click opens an editor plugin placed over the clicked
 * row, and its callback stores a new comment at that price. The context menu offers edit, delete
 * and clear-all. Mouse handling sets the hover price used by the base drawing and manages
 * scroll-animation pauses, so the ladder holds still while an editor is open.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.LadderView;
using TradingPlatform.PresentationLayer.Renderers.LadderView.Model;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Model;

namespace 냤
{
    internal class OrderCommentRenderer : CommentRendererBase
    {
        private readonly INativeControl _nativeControl;
        /// <summary>
        /// This is set by any click inside the column, including a right click, and cleared only
        /// when the editor callback runs.
        /// </summary>
        private bool _isEditing;

        public override string ColumnId => g.qf.낺넁();

        public OrderCommentRenderer(ScalperGeneralSettings generalSettings, DOMDataModelBase DOMDataModelBase, Level2ModelBase level2DataModel, INativeControl nativeControl) : base(generalSettings, level2DataModel, nativeControl as IModifierKeys)
        {
            _nativeControl = nativeControl;
            // The controller shares this column's CommentCache. Hover highlighting is turned on
            // for this column.
            _commentController = new 냣.냣냇(CommentCache);
            _highlightHover = true;
        }

        public override IEnumerable<NativeMenuItem> GetMenuItems(NativeMouseEventArgs e)
        {
            // A click outside the column gives no menu. Edit and delete items are added only when
            // a comment exists at the clicked price.
            if (!Rectangle.Contains(e.Location))
            {
                return null;
            }

            var result = new List<NativeMenuItem>();

            var price = 낒냁낫.PixelToPrice(Rectangle.Y, e.Y);
            var isExist = _commentLines.낿(price, false, out var line);
            if (isExist)
            {
                result.Add(new NativeMenuItem
                {
                    Text = g.qf.낺넏(),
                    Action = _ => OpenCommentEditor(line),
                });
                result.Add(new NativeMenuItem
                {
                    Text = g.qf.낭넎(),
                    Action = _ => _commentLines.낿(line),
                });
                result.Add(new NativeMenuSeparator());
            }

            result.Add(new NativeMenuItem
            {
                Text = g.qf.낺냧(),
                Enabled = _commentLines.냎() > 0,
                Action = _ => _commentLines.낰()
            });

            return result;
        }

        public override void Localize()
        {
            base.Localize();

            DefaultHeaderText = loc.@_(g.qf.낺넁(), null, g.qf.낺냪());
        }

        public override IEnumerable<NativeMenuItem> 냭()
        {
            var moreItems = base.냭()?.ToList() ?? [];
            moreItems.Add(new NativeMenuSeparator());
            moreItems.Add(new NativeMenuItem { Action = ClearComments, Text = loc.@_(g.qf.낺냟(), null, g.qf.낺냪()) });
            return moreItems;
        }

        public override bool ProcessMouseClick(ScalperMouseNativeEventArgs e)
        {
            // Hidden columns and points outside the bounds are ignored. The right and bottom edges
            // count as inside.
            if (!Visible ||

                e.X < Rectangle.X || e.X > Rectangle.Right
                || e.Y < Rectangle.Top || e.Y > Rectangle.Bottom)
            {
                return false;
            }

            // This is set before the right-button check, so a right click also counts as editing.
            _isEditing = true;

            if (e.Button == NativeMouseButtons.Right)
            {
                return false;
            }

            var price = 낒냁낫.PixelToPrice(Rectangle.Y, e.Y);
            // Converting the price back to pixels snaps the editor to the top of the clicked row,
            // one tick tall. The editor is then sized to the column width by 30 pixels.
            var colomnRect = new Rectangle(Rectangle.X, 낒냁낫.PriceToPixel(Rectangle.Top, price), Rectangle.Width, 낒날넎.Tick_HeightPixel);

            var screenPoint = _nativeControl.PointToScreen(colomnRect.X, colomnRect.Y);

            var comment = string.Empty;
            var isExist = _commentLines.낿(price, false, out var line);
            if (isExist)
            {
                comment = line.Comment;
            }

            // The editor is pre-filled with the existing comment, or an empty string.
            var setting = new SettingItemString(g.qf.낒낸(), comment, 0) { ApplyOnEachInput = true };

            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
            {
                Name = g.qf.넎냇(),
                Parameters = new PluginParameters().Add(g.qf.낽(), setting).Add(g.qf.낡(), screenPoint).Add(g.qf.너냃(), new Size(colomnRect.Width, 30)).Add(g.qf.낒냑(), new System.Action<object>(o =>
                {
                    // The callback ignores input when the model has no symbol. Otherwise it builds
                    // a new styled line, stores it at the captured price and clears both editing
                    // flags.
                    if (낒날넎.Symbol == null)
                        return;

                    var newLine = CreateLine(price);
                    newLine.Comment = o.ToString();
                    _commentLines.낿(price, newLine);
                    _isEditing = false;
                    ((DOMDataModelBase)낒날넎).PauseScrollAnimationWhenUnfocused = false;
                }))
            });

            return base.ProcessMouseClick(e);
        }

        public override bool ProcessMouseMove(ScalperMouseNativeEventArgs e)
        {
            ((DOMDataModelBase)낒날넎).PauseScrollAnimation |= Rectangle.Contains(e.Location);

            // Outside the column, MouseOnPrice becomes double.MinValue, which matches no row.
            // Inside, this returns true without calling the base.
            if (!Visible ||

                e.X < Rectangle.X || e.X > Rectangle.Right
                || e.Y < Rectangle.Top || e.Y > Rectangle.Bottom)
            {
                base.MouseOnPrice = double.MinValue;
                return false;
            }

            base.MouseOnPrice = 낒냁낫.PixelToPrice(Rectangle.Y, e.Y);

            return true;
        }

        public override bool ProcessMouseLeave(EventArgs e)
        {
            // While an edit is pending, only the unfocused pause is kept on, so the ladder stays
            // put when focus moves to the editor.
            if (!_isEditing)
            {
                ((DOMDataModelBase)낒날넎).PauseScrollAnimation = false;
                ((DOMDataModelBase)낒날넎).PauseScrollAnimationWhenUnfocused = false;
            }
            else
            {
                ((DOMDataModelBase)낒날넎).PauseScrollAnimationWhenUnfocused = true;
            }

            return base.ProcessMouseLeave(e);
        }

        private void ClearComments(NativeMenuItem menuitem)
        {
            _commentLines?.낰();
        }

        private void OpenCommentEditor(너.ScalperComment line)
        {
            // The marker is the price text, and the title parameter joins the symbol name and the
            // price.
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
            {
                Name = g.qf.낤넁(),
                Marker = line.Price.ToString(),
                Parameters = new PluginParameters(g.qf.낤넏(), line).Add(g.qf.냵(), $"{낒냁낫.Symbol.Name}{g.qf.낭냔()}{line.Price}"),
            });
        }

        private 너.ScalperComment CreateLine(double price)
        {
            // The new line takes the current text colour, the column back colour and its own clone
            // of the main font, so later font changes elsewhere do not alter it.
            var result = new 너.ScalperComment(price);
            var brush = (SolidBrush)(_commentTextBrush ?? 넌(0));
            result.낿(brush.Color, base.CommentBackColor, 낒넑낤.MainTextFont.Clone() as Font);
            return result;
        }
    }
}
