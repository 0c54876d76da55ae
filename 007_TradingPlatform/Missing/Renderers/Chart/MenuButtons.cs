// Chart centre: the small plate buttons the TPO renderer draws on a profile (the merge/split button with its
// menu, the HM toggle) and the cell value of the TPO statistics; absent from the repository, written from callers.
using System;
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>A text plate drawn at a point; a click on it runs its click handlers. Active plates are drawn accented.</summary>
    public class MenuButton
    {
        private static readonly Font font = new Font(FontFamily.GenericSansSerif, 8f);
        private readonly List<Action<MenuButton>> clickHandlers = new List<Action<MenuButton>>();
        private bool hovered;

        public string Text { get; set; } = string.Empty;

        public bool IsActive { get; set; }

        public Rectangle ClientRectangle { get; protected set; }

        public int Height => font.Height + 4;

        public Color BackColor { get; set; } = Color.FromArgb(60, 60, 60);

        public Color ActiveBackColor { get; set; } = Color.FromArgb(41, 98, 255);

        public Color ForeColor { get; set; } = Color.White;

        public void AddClickHandler(Action<MenuButton> handler) => this.clickHandlers.Add(handler);

        public void RemoveClickHandler(Action<MenuButton> handler) => this.clickHandlers.Remove(handler);

        public virtual void Draw(Graphics gr, int x, int y)
        {
            var size = gr.MeasureString(this.Text ?? string.Empty, font).ToSize();
            this.ClientRectangle = new Rectangle(x, y, size.Width + 8, this.Height);
            var back = this.IsActive ? this.ActiveBackColor : this.BackColor;
            if (this.hovered)
                back = ControlPaint.Light(back);
            using var backBrush = new SolidBrush(back);
            using var foreBrush = new SolidBrush(this.ForeColor);
            gr.FillRectangle(backBrush, this.ClientRectangle);
            gr.DrawString(this.Text ?? string.Empty, font, foreBrush, x + 4, y + 2);
        }

        public void ProcessMouseMove(ChartMouseNativeEventArgs e)
        {
            bool over = this.ClientRectangle.Contains(e.Location);
            if (over != this.hovered)
                e.NeedRedraw = true;
            this.hovered = over;
        }

        public virtual void ProcessMouseClick(ChartMouseNativeEventArgs e)
        {
            if (!this.ClientRectangle.Contains(e.Location))
                return;
            foreach (var handler in this.clickHandlers.ToArray())
                handler(this);
            e.Handled = true;
            e.NeedRedraw = true;
        }

        private static class ControlPaint
        {
            public static Color Light(Color color) => Color.FromArgb(color.A, Math.Min(255, color.R + 30), Math.Min(255, color.G + 30), Math.Min(255, color.B + 30));
        }
    }

    /// <summary>A plate button that opens the menu <see cref="GetActionItems"/> gives when clicked.</summary>
    public class MenuSplitButton : MenuButton
    {
        public Func<List<NativeMenuItem>> GetActionItems { get; set; }

        /// <summary>The menu the last click opened (null: none).</summary>
        public NativeContextMenu OpenedMenu { get; private set; }

        public NativeContextMenu CreateContextMenu() => new NativeContextMenu((this.GetActionItems?.Invoke() ?? new List<NativeMenuItem>()).ToArray());

        public override void ProcessMouseClick(ChartMouseNativeEventArgs e)
        {
            if (this.ClientRectangle.Contains(e.Location))
                this.OpenedMenu = this.CreateContextMenu();
            base.ProcessMouseClick(e);
        }
    }
}

namespace TradingPlatform.PresentationLayer.Renderers.Chart.TPO
{
    /// <summary>A TPO statistics cell: its text and, when highlighted, its back brush.</summary>
    internal class CellData
    {
        public string Text { get; set; } = string.Empty;

        public Brush BackColor { get; set; }
    }
}
