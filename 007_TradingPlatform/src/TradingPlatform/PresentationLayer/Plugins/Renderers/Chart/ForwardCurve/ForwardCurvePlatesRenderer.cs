/*
 * Draws a row of legend plates across the top of a chart window, one per visible item: a colour
 * dot, the item text and a close glyph. Draw lays out each plate and stores its rectangle in the
 * item, and FindItem later hit-tests the mouse against those stored rectangles, so hit tests use
 * the layout from the last Draw. Mouse moves track the hovered plate and the pointer position for
 * highlighting. Left clicks and the context menu raise OnRemoveRoot or OnSettingsRoot for the
 * clicked item, and the Show menu entry toggles the item's visibility and resets the chart scales.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Threading;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.PresentationLayer.Renderers.Chart;

namespace TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.ForwardCurve
{
    using Resources = TradingPlatform.PresentationLayer.Plugins.Resources;
    using Utils = TradingPlatform.PresentationLayer.Renderers.Chart.Utils;
    public class ForwardCurvePlatesRenderer : ChartBaseRenderer
    {
        private const int DefaultPlateWidth = 20;
        private const int DefaultPlateHeight = 20;

        /// <summary>
        /// Public and mutable: callers set Text, Color and flags on these items, and Draw reads
        /// them on each pass.
        /// </summary>
        public List<ForwardCurvePlatesRendererItem> Items = new List<ForwardCurvePlatesRendererItem>();
        /// <summary>
        /// Item under the mouse, used by Draw to highlight its text and close glyph.
        /// </summary>
        private ForwardCurvePlatesRendererItem hoveredItem;
        /// <summary>
        /// Invoked with the item whose removal is requested; the Remove menu entry and a click on
        /// the close glyph both raise it.
        /// </summary>
        private Action<ForwardCurvePlatesRendererItem> onRemoveRoot;
        private Action<ForwardCurvePlatesRendererItem> onSettingsRoot;
        /// <summary>
        /// Last pointer position inside the window; Point.Empty after the mouse leaves.
        /// </summary>
        private Point mouseLocation;

        public event Action<ForwardCurvePlatesRendererItem> OnRemoveRoot
        {
            // Lock-free subscribe using the same compare-and-retry loop as the other events.
            add
            {
                Action<ForwardCurvePlatesRendererItem> action = this.onRemoveRoot;
                Action<ForwardCurvePlatesRendererItem> action2;
                do
                {
                    action2 = action;
                    Action<ForwardCurvePlatesRendererItem> value2 = (Action<ForwardCurvePlatesRendererItem>)Delegate.Combine(action2, value);
                    action = Interlocked.CompareExchange(ref this.onRemoveRoot, value2, action2);
                }
                while ((object)action != action2);
            }
            remove
            {
                Action<ForwardCurvePlatesRendererItem> action = this.onRemoveRoot;
                Action<ForwardCurvePlatesRendererItem> action2;
                do
                {
                    action2 = action;
                    Action<ForwardCurvePlatesRendererItem> value2 = (Action<ForwardCurvePlatesRendererItem>)Delegate.Remove(action2, value);
                    action = Interlocked.CompareExchange(ref this.onRemoveRoot, value2, action2);
                }
                while ((object)action != action2);
            }
        }

        /// <summary>
        /// Raised by a left click on a plate outside its close cell, and by the Settings menu
        /// entry.
        /// </summary>
        public event Action<ForwardCurvePlatesRendererItem> OnSettingsRoot
        {
            add
            {
                Action<ForwardCurvePlatesRendererItem> action = this.onSettingsRoot;
                Action<ForwardCurvePlatesRendererItem> action2;
                do
                {
                    action2 = action;
                    Action<ForwardCurvePlatesRendererItem> value2 = (Action<ForwardCurvePlatesRendererItem>)Delegate.Combine(action2, value);
                    action = Interlocked.CompareExchange(ref this.onSettingsRoot, value2, action2);
                }
                while ((object)action != action2);
            }
            remove
            {
                Action<ForwardCurvePlatesRendererItem> action = this.onSettingsRoot;
                Action<ForwardCurvePlatesRendererItem> action2;
                do
                {
                    action2 = action;
                    Action<ForwardCurvePlatesRendererItem> value2 = (Action<ForwardCurvePlatesRendererItem>)Delegate.Remove(action2, value);
                    action = Interlocked.CompareExchange(ref this.onSettingsRoot, value2, action2);
                }
                while ((object)action != action2);
            }
        }

        /// <summary>
        /// Creates count items, each visible and not hidden, with no text and an empty colour.
        /// </summary>
        public ForwardCurvePlatesRenderer(int count)
        {
            for (int i = 0; i < count; i++)
            {
                Items.Add(new ForwardCurvePlatesRendererItem());
            }
        }

        public override void Draw(Graphics gr, ChartWindow window, ChartWindowsContainerBase windowsContainer, object advParams = null)
        {
            // The base renderer draws first, and the plates are drawn over it.
            base.Draw(gr, window, windowsContainer, advParams);

            try
            {
                gr.SetClip(window.ClientRectangle);
                // The plates form a single row at y = 0, starting 10 px from the left.
                int num = 0;
                int num2 = 10;
                // advParams is cast but not used; an object of another type throws here, and the
                // catch below logs the error.
                _ = (ChartRendererDrawingAdvancedParams)advParams;
                Font font = new Font(Sansation.FontFamily, 10f);
                for (int i = 0; i < Items.Count; i++)
                {
                    ForwardCurvePlatesRendererItem forwardCurvePlatesRendererItem = Items[i];
                    if (!forwardCurvePlatesRendererItem.Hidden)
                    {
                        // Text cell width is the measured text width plus 10 px of padding.
                        int num3 = (int)Math.Round(gr.MeasureString(forwardCurvePlatesRendererItem.Text, font).Width) + 10;
                        forwardCurvePlatesRendererItem.ClientRectangle.X = num2;
                        forwardCurvePlatesRendererItem.ClientRectangle.Y = num;
                        forwardCurvePlatesRendererItem.ClientRectangle.Height = 17;
                        // A plate is a 17 px dot cell, the text cell and a 17 px close cell; for
                        // text measuring 60 px, num3 is 70 and the width is 104.
                        forwardCurvePlatesRendererItem.ClientRectangle.Width = 17 + num3 + 17;
                        // The background uses alpha 200, so the chart behind stays faintly
                        // visible.
                        gr.FillRectangle(new SolidBrush(Color.FromArgb(200, Application.Instance.Themes.SelectedTheme.SecondaryBackColor)), forwardCurvePlatesRendererItem.ClientRectangle);
                        SolidBrush solidBrush2 = new SolidBrush(forwardCurvePlatesRendererItem.Color);
                        // Items switched off with Show keep their plate, but their dot is filled
                        // with the back colour.
                        if (!forwardCurvePlatesRendererItem.Visible)
                        {
                            solidBrush2 = new SolidBrush(Application.Instance.Themes.SelectedTheme.PrimaryBackColor);
                        }
                        Rectangle rect = new Rectangle(forwardCurvePlatesRendererItem.ClientRectangle.Left, forwardCurvePlatesRendererItem.ClientRectangle.Top, 17, 17);
                        // Shrinks the 17 px cell by 5 px on each side, leaving a 7 px dot.
                        rect.Inflate(-5, -5);
                        gr.FillEllipse(solidBrush2, rect);
                        SolidBrush solidBrush3 = new SolidBrush(Application.Instance.Themes.SelectedTheme.SecondaryTextColor);
                        // Reference comparison: only the plate under the mouse gets the brighter
                        // text colour.
                        if (forwardCurvePlatesRendererItem == hoveredItem)
                        {
                            solidBrush3 = new SolidBrush(Application.Instance.Themes.SelectedTheme.PrimaryTextColor);
                        }
                        gr.DrawString(forwardCurvePlatesRendererItem.Text, font, solidBrush3, new Rectangle(forwardCurvePlatesRendererItem.ClientRectangle.Left + 17, forwardCurvePlatesRendererItem.ClientRectangle.Top, num3, forwardCurvePlatesRendererItem.ClientRectangle.Height), Utils.StringFormatCenterCenter);
                        SolidBrush solidBrush4 = new SolidBrush(Application.Instance.Themes.SelectedTheme.SecondaryTextColor);
                        Rectangle closeRectangle = forwardCurvePlatesRendererItem.CloseRectangle;
                        // The close glyph is highlighted only when the pointer is over that 17 px
                        // cell, not merely over the plate.
                        if (forwardCurvePlatesRendererItem == hoveredItem && closeRectangle.Contains(mouseLocation))
                        {
                            solidBrush4 = new SolidBrush(Application.Instance.Themes.SelectedTheme.PrimaryTextColor);
                        }
                        gr.DrawString("_", Resources.Fonts.IconsFont7, solidBrush4, closeRectangle.Left, closeRectangle.Top + 3);
                        // Moves to the next plate with a 10 px gap: a plate at x 10 with width 104
                        // puts the next one at 124. Hidden items take no space.
                        num2 += forwardCurvePlatesRendererItem.ClientRectangle.Width + 10;
                    }
                }
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
            finally
            {
                gr.ResetClip();
            }
        }

        /// <summary>
        /// Returns the first non-hidden item whose rectangle from the last Draw contains p, or null
        /// when none does.
        /// </summary>
        private ForwardCurvePlatesRendererItem FindItem(Point p)
        {
            foreach (ForwardCurvePlatesRendererItem item in Items)
            {
                // Hidden items keep their last rectangle, so they must be excluded explicitly.
                if (!item.Hidden && item.ClientRectangle.Contains(p))
                {
                    return item;
                }
            }
            return null;
        }

        /// <summary>
        /// Right-click on a plate returns a menu with Show, Remove and Settings; elsewhere the base
        /// renderer's menu is used.
        /// </summary>
        public override NativeContextMenu GetContextMenu(NativeMouseEventArgs e, ChartBase chart)
        {
            ForwardCurvePlatesRendererItem tt = FindItem(e.Location);
            if (tt != null)
            {
                NativeContextMenu nativeContextMenu = new NativeContextMenu();
                // Counts the items that are both shown as plates and switched on, for the rule
                // below.
                int visibleItems = Items.Count((item) => !item.Hidden && item.Visible);
                // Show can always switch an item on, but it can switch one off only while another
                // item is still on, so at least one curve stays visible; with one visible item,
                // its entry is disabled.
                nativeContextMenu.Items.Add(new NativeMenuItem
                {
                    Text = loc._("Show", null, 11),
                    ClickType = NativeMenuClickType.Close,
                    IsCheckable = true,
                    Checked = tt.Visible,
                    Enabled = !(tt.Visible) || visibleItems > 1,
                    Action = delegate
                    {
                        // Toggles the item, redraws the chart buffer and resets all axes; the
                        // chart must be a ForwardCurveChart or the cast throws.
                        tt.Visible = !tt.Visible;
                        chart.RedrawBuffer();
                        ((ForwardCurveChart)chart).ResetScales(AxisTypes.AllAxis);
                    }
                });
                nativeContextMenu.Items.Add(new NativeMenuItem
                {
                    Text = loc._("Remove", null, 11),
                    ClickType = NativeMenuClickType.Close,
                    Action = delegate
                    {
                        // The renderer does not remove the item itself; the subscriber decides
                        // what removal means.
                        onRemoveRoot?.Invoke(tt);
                    }
                });
                nativeContextMenu.Items.Add(new NativeMenuSeparator());
                nativeContextMenu.Items.Add(new NativeMenuItem
                {
                    Text = loc._("Settings", null, 11),
                    ClickType = NativeMenuClickType.Close,
                    Action = delegate
                    {
                        onSettingsRoot?.Invoke(tt);
                    }
                });
                return nativeContextMenu;
            }
            return base.GetContextMenu(e, chart);
        }

        /// <summary>
        /// A left click on the close cell requests removal, and anywhere else on the plate requests
        /// settings.
        /// </summary>
        public override bool ProcessMouseDown(ChartMouseNativeEventArgs e)
        {
            if (e.Button == MouseButtons.Left)
            {
                ForwardCurvePlatesRendererItem tt = FindItem(e.Location);
                if (tt != null)
                {
                    if (tt.CloseRectangle.Contains(e.Location))
                    {
                        this.onRemoveRoot?.Invoke(tt);
                    }
                    else
                    {
                        this.onSettingsRoot?.Invoke(tt);
                    }
                }
            }
            // The base handler still runs after a plate click and supplies the return value.
            return base.ProcessMouseDown(e);
        }

        public override bool ProcessMouseMove(ChartMouseNativeEventArgs e)
        {
            // Stored before the hit test so Draw can tell whether the pointer is over the close
            // cell.
            mouseLocation = e.Location;
            ForwardCurvePlatesRendererItem forwardCurvePlatesRendererItem = FindItem(e.Location);
            // A change of hovered plate, including to or from none, requests a redraw and returns
            // true without calling the base handler.
            if (forwardCurvePlatesRendererItem != hoveredItem)
            {
                hoveredItem = forwardCurvePlatesRendererItem;
                e.NeedRedraw = true;
                return true;
            }
            return base.ProcessMouseMove(e);
        }

        /// <summary>
        /// Clears the stored position; the base handler runs only when no plate was hovered.
        /// </summary>
        public override void ProcessMouseLeave(NativeMouseEventArgs e)
        {
            mouseLocation = Point.Empty;
            if (hoveredItem != null)
            {
                hoveredItem = null;
            }
            else
            {
                base.ProcessMouseLeave(e);
            }
        }
    }
}
