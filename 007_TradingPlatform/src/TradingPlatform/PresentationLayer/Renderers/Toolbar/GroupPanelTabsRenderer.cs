/*
 * Renders group panel tabs that the user can drag to reorder or pull out of the strip. A mouse
 * down records the press point, and moving more than 10 px from it turns the pressed tab into the
 * dragged tab. While dragging, the pointer's Y is clamped to the tab row. Leaving the row by over
 * 30 px raises OnDragOutside and cancels the drag. Mouse up moves the dragged tab in the items
 * list and raises OnTabMoved. DrawBitmap paints a preview of the dragged tab over the tab under
 * the pointer.
 */
using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.PresentationLayer.Plugins;
using System;
using System.Drawing;

namespace TradingPlatform.PresentationLayer.Renderers.Toolbar;

public class GroupPanelTabsRenderer : ToolBarRenderer
{
    public event Action<ToolBarRendererBaseItem> OnDragOutside;
    public event Action OnTabMoved;

    private bool allowMovingTabs = true;

    private const int ArrowHeight = 20;
    public bool AllowMovingTabs { get => allowMovingTabs; set => allowMovingTabs = value; }

    public GroupPanelTabsRenderer(INativeWindow window)
        : base(window)
    {
        AllowScrolling = true;
    }

    protected override void DrawBitmap(Graphics gr)
    {
        base.DrawBitmap(gr);
        // The preview is drawn only while a drag is hovering over a tab other than the dragged
        // one.
        if (draggedTabItem != null && HoverItem != null && HoverItem != draggedTabItem && AllowMovingTabs)
        {
            var savedRgn = gr.ClipBounds;
            gr.FillRectangle(new SolidBrush(Color.FromArgb(0, 86, 108)), draggedTabItem.ClientRectangle);
            gr.FillRectangle(new SolidBrush(Color.FromArgb(37, 46, 55)), HoverItem.ClientRectangle);
            var rec = HoverItem.ClientRectangle;
            // The hovered tab's rectangle is narrowed by 10 px for the clip, so the preview cannot
            // paint over the tab's right edge.
            rec.Width -= 10;
            gr.SetClip(rec);
            var clientRect = draggedTabItem.ClientRectangle;
            ((ToolBarRendererGroupPanelItem)draggedTabItem).CalcClientRectangleForMoving(HoverItem.ClientRectangle.X, HoverItem.ClientRectangle.Y, HoverItem.ClientRectangle.Width, gr);
            draggedTabItem.Draw(gr);
            draggedTabItem.ClientRectangle = clientRect;
            gr.SetClip(savedRgn);
        }
    }

    /// <summary>
    /// The mouse-down event used as the drag origin; null means no press is pending.
    /// </summary>
    private NativeMouseEventArgs startScrollEvent;
    /// <summary>
    /// Non-null only while a tab is being dragged.
    /// </summary>
    ToolBarRendererBaseItem draggedTabItem;
    protected override void ProcessMouseDown(NativeMouseEventArgs e)
    {
        base.ProcessMouseDown(e);
        startScrollEvent = e;
    }

    protected override void ProcessMouseMove(NativeMouseEventArgs e)
    {
        if (draggedTabItem == null)
        {
            base.ProcessMouseMove(e);
            // Either axis counts. A press at (50,8) and a move to (62,8) differ by 12 in X, which
            // exceeds 10, so the drag starts.
            if (startScrollEvent != null && LastMouseDownItem != null && (Math.Abs(startScrollEvent.X - e.X) > 10 || Math.Abs(startScrollEvent.Y - e.Y) > 10))
            {
                draggedTabItem = LastMouseDownItem;
                BGisDirty();
            }
        }
        else if (draggedTabItem != null)
        {
            // Ends the drag when the pointer is over 30 px above or below the pressed tab, or
            // beyond the last tab's right edge or the first tab's left edge.
            if (LastMouseDownItem.ClientRectangle.Y - e.Y > 30 || (e.Y - LastMouseDownItem.ClientRectangle.Bottom) > 30 || (e.X - items[^1].ClientRectangle.Right > 30 || (items[0].ClientRectangle.Left - e.X) > 30))
            {
                OnDragOutside?.Invoke(draggedTabItem);
                LastMouseDownItem = null;
                draggedTabItem = null;
                startScrollEvent = null;
                // Capture is released here because this drag never reaches the mouse-up reorder.
                NativeControl.ReleaseMouseCapture();
                BGisDirty();
                return;
            }
            // With Y clamped, hover tracking stays on the tab row even when the pointer drifts
            // vertically.
            var arg = GetMouseEventInTabRectangeCoord(e);
            base.ProcessMouseMove(arg);
        }
    }

    protected override void ProcessMouseUp(NativeMouseEventArgs e)
    {
        var arg = e;
        if (draggedTabItem != null)
            arg = GetMouseEventInTabRectangeCoord(e);
        var upItem = HitTest(arg.X, arg.Y);
        if (draggedTabItem != null && upItem != null && AllowMovingTabs)
        {
            if (draggedTabItem != upItem)
            {
                // Moving right puts the tab after the target, and moving left puts it before. For
                // [A,B,C,D], dragging A onto C gives [B,C,A,D], and dragging D onto B gives
                // [A,D,B,C].
                int oldIndex = items.IndexOf(draggedTabItem);
                int newIndex = items.IndexOf(upItem);
                items.Remove(draggedTabItem);
                var index = items.IndexOf(upItem);
                if (index != -1)
                    items.Insert(index + (oldIndex < newIndex ? 1 : 0), draggedTabItem);
                else
                {
                    // Reached only when the target is not in the list; the tab then goes to the
                    // front.
                    items.Insert(0, draggedTabItem);
                }
                UpdateLeftRightItemsCache();
                OnTabMoved?.Invoke();
            }
            LastMouseDownItem = null;
        }
        draggedTabItem = null;
        startScrollEvent = null;

        // The base handler gets the original, unclamped event.
        base.ProcessMouseUp(e);
    }

    /// <summary>
    /// Clamps Y between the top padding and 2 px above the pressed tab's bottom, leaving X as is.
    /// With Padding.Top 2 and a tab bottom of 30, a Y of 45 becomes 28. Inside that range the same
    /// event object is returned.
    /// </summary>
    private NativeMouseEventArgs GetMouseEventInTabRectangeCoord(NativeMouseEventArgs a)
    {
        var res = a;
        int minY = (int)Padding.Top;
        int maxY = LastMouseDownItem.ClientRectangle.Bottom - 2;
        if (a.Y < minY || a.Y > maxY)
        {
            int y = a.Y;
            if (y < minY)
                y = minY;
            if (y > maxY)
                y = maxY;
            res = new NativeMouseEventArgs(a.Button, a.Clicks, a.X, y, a.Delta);
        }

        return res;
    }

    public override void OnThemeChanged()
    {
        base.OnThemeChanged();

        BackgroundColor = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;

        leftArrow.BackGroundColor = BackgroundColor;
        rightArrow.BackGroundColor = BackgroundColor;
    }

    public override void OnResize()
    {
        base.OnResize();
        // The scroll arrows are set to ArrowHeight after the base has resized the layout.
        leftArrow.ClientRectangle.Height = ArrowHeight;
        rightArrow.ClientRectangle.Height = ArrowHeight;
    }
}
