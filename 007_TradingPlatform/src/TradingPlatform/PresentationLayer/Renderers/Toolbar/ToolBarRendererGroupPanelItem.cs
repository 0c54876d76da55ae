/*
 * Lays out and draws a toolbar group tab built from child items in a fixed left-to-right order: an
 * optional burger button, the text label, an optional simulation button and delay value, and an
 * optional close button. CalcClientRectangle places each child from the running right edge and
 * sizes the panel to end at the last child. Draw paints the children in the same order, over a
 * filled background when the panel is selected. Mouse down records the child under the cursor, and
 * a click fires OnActionMouseClick or OnCloseMouseClick only if it lands on that same child.
 */
using System;
using System.Drawing;
using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking;


namespace TradingPlatform.PresentationLayer.Renderers.Toolbar;

public class ToolBarRendererGroupPanelItem : ToolBarRendererBaseItem
{
    /// <summary>
    /// Changing selection recolours the label through UpdateTextColor; the burger button is laid
    /// out and drawn only while Selected and AllowBurger are both true.
    /// </summary>
    public bool Selected
    {
        get => selected;
        set
        {
            selected = value;
            UpdateTextColor();
            parentToolbar?.BGisDirty();
        }
    }

    private bool selected;

    /// <summary>
    /// The text is kept here and forwarded to the label, which is the item that gets measured and
    /// drawn.
    /// </summary>
    public string Text
    {
        get => text;
        set
        {
            text = value;
            if (rebelLabel != null)
                rebelLabel.Text = value;
            parentToolbar?.BGisDirty();
        }
    }

    private string text;

    public bool AllowClose
    {
        get => allowClose;
        set
        {
            allowClose = value;
            parentToolbar?.BGisDirty();
        }
    }

    private bool allowClose = true;

    /// <summary>
    /// Unlike the other setters, AllowBurger does not call BGisDirty, so the change appears only on
    /// the next layout and draw.
    /// </summary>
    private bool allowBurger = true;
    public bool AllowBurger
    {
        get => allowBurger;
        set
        {
            allowBurger = value;
        }
    }
    public LinkingColor LinkingColor
    {
        get => linkingColor;
        set
        {
            linkingColor = value;
            UpdateTextColor();
        }
    }

    private LinkingColor linkingColor;

    /// <summary>
    /// Simulation visibility and text live on the simulator child item; this panel keeps no copy.
    /// </summary>
    public bool IsSimulated
    {
        get => simulator.Visible;
        set => simulator.Visible = value;
    }

    public string SimulationText
    {
        get => simulator.Text;
        set => simulator.Text = value;
    }

    /// <summary>
    /// Write-only: the value gets the Chars.MS suffix, and the delay item is hidden when the value
    /// is 0, e.g. 150 shows "150" plus that suffix, while 0 hides it.
    /// </summary>
    public int DelayValueMs
    {
        set
        {
            delayValue.Text = $"{value}{Chars.MS}";
            delayValue.Visible = value != 0;
        }
    }

    public event Action OnActionMouseClick;
    public event Action OnCloseMouseClick;

    private ToolBarRendererImageButtonItem BurgerButton;
    private ToolBarRendererImageButtonItem closeButton;
    private ToolBarSimulationButton simulator;
    private ToolBarRendererLabelItem rebelLabel;
    private ToolBarRendererStringValueItem delayValue;
    /// <summary>
    /// Child under the cursor at the last mouse down, or null; clicks are compared with it, so the
    /// press and the release must land on the same button.
    /// </summary>
    private ToolBarRendererBaseItem lastMouseDownItem;

    /// <summary>
    /// Starts as black and is replaced by the theme's PrimaryBackColor when the constructor calls
    /// OnThemeChanged.
    /// </summary>
    private SolidBrush SelectedBrush = new SolidBrush(Color.FromArgb(0, 0, 0));

    public ToolBarRendererGroupPanelItem()
    {
        BurgerButton = new ToolBarRendererImageButtonItem()
        {
            Glyph = Glyphs.BurgerMenu,
            Mode = ToolBarRendererImageButtonItemMode.Glyph,
            Padding = 0
        };

        rebelLabel = new ToolBarRendererLabelItem()
        {
            Font = new Font(Chars.UbuntuMedium, 8),
            Padding = 5
        };
        simulator = new ToolBarSimulationButton()
        {
            Padding = 5
        };
        delayValue = new ToolBarRendererStringValueItem()
        {
            Padding = 5
        };
        closeButton = new ToolBarRendererImageButtonItem()
        {
            Glyph = Glyphs.XClose,
            Mode = ToolBarRendererImageButtonItemMode.Glyph,
            Padding = 4
        };
        // Runs after all children exist, so the buttons get their theme glyph colours and
        // UpdateTextColor can colour the label.
        OnThemeChanged();
    }

    public override void CalcClientRectangle(int x, int y, Graphics gr)
    {
        ClientRectangle.X = x;
        ClientRectangle.Y = y;
        // The height is fixed at 20; the final width is set by one of the close-button branches at
        // the end.
        ClientRectangle.Width = 200;
        ClientRectangle.Height = 20;
        int lastWidth = 0;

        if (Selected && AllowBurger)
        {
            BurgerButton.ClientRectangle.X = ClientRectangle.X;
            // Y - 1 lifts the 20x20 button one pixel above the panel top; the label then starts 2
            // pixels before the button's right edge so it sits close to the icon.
            BurgerButton.ClientRectangle.Y = ClientRectangle.Y - 1;
            BurgerButton.ClientRectangle.Width = 20;
            BurgerButton.ClientRectangle.Height = 20;
            rebelLabel.CalcClientRectangle(BurgerButton.ClientRectangle.Right - 2, y, gr);
        }
        else
        {
            // An empty rectangle stops GetButton from hitting a burger button that is not shown.
            BurgerButton.ClientRectangle = Rectangle.Empty;
            rebelLabel.CalcClientRectangle(x + 5, y, gr);
        }
        // lastWidth holds an absolute right edge, not a width; each later child starts 5 pixels
        // after it.
        lastWidth = rebelLabel.ClientRectangle.Right;
        if (IsSimulated)
        {
            simulator.CalcClientRectangle(lastWidth + 5, y, gr);
            ClientRectangle.Width += simulator.ClientRectangle.Width;
            lastWidth = simulator.ClientRectangle.Right;
        }
        if (delayValue.Visible)
        {
            delayValue.CalcClientRectangle(lastWidth + 5, y, gr);
            ClientRectangle.Width += delayValue.ClientRectangle.Width;
            lastWidth = delayValue.ClientRectangle.Right;
        }
        if (AllowClose)
        {
            closeButton.ClientRectangle.X = lastWidth;
            closeButton.ClientRectangle.Y = ClientRectangle.Y - 1;
            closeButton.ClientRectangle.Width = 20;
            closeButton.ClientRectangle.Height = 20;
            // Example: x = 100, label right edge 160, no simulator or delay; the close button
            // spans 160 to 180 and the panel width is 180 - 100 = 80.
            ClientRectangle.Width = closeButton.ClientRectangle.Right - x;
        }
        else
        {
            closeButton.ClientRectangle = Rectangle.Empty;
            // Without a close button the panel ends 5 pixels past the last child, e.g. a right
            // edge of 160 at x = 100 gives a width of 65.
            ClientRectangle.Width = lastWidth - x + 5;
        }
    }

    /// <summary>
    /// Uses a width given by the caller: when the burger shows, the label width is forced to width
    /// - 50. The simulator, delay item and close button are not repositioned here.
    /// </summary>
    public void CalcClientRectangleForMoving(int x, int y, int width, Graphics gr)
    {
        ClientRectangle.X = x;
        ClientRectangle.Y = y;
        ClientRectangle.Width = 200;
        ClientRectangle.Height = 20;

        if (Selected && AllowBurger)
        {
            BurgerButton.ClientRectangle.X = ClientRectangle.X;
            BurgerButton.ClientRectangle.Y = ClientRectangle.Y - 1;
            BurgerButton.ClientRectangle.Width = 20;
            BurgerButton.ClientRectangle.Height = 20;
            rebelLabel.CalcClientRectangle(BurgerButton.ClientRectangle.Right - 2, y, gr);
            rebelLabel.ClientRectangle.Width = width - 50;
        }
        else
        {
            BurgerButton.ClientRectangle = Rectangle.Empty;
            rebelLabel.CalcClientRectangle(x + 5, y, gr);
        }
        ClientRectangle.Width = width;
    }

    public override void Draw(Graphics gr)
    {
        base.Draw(gr);
        // The background is filled first so the children are drawn on top of it.
        if (selected)
            gr.FillRectangle(SelectedBrush, ClientRectangle);

        if (Selected && AllowBurger)
            BurgerButton.Draw(gr);
        rebelLabel.Draw(gr);
        simulator.Draw(gr);
        if (delayValue.Visible)
            delayValue.Draw(gr);
        if (AllowClose)
            closeButton.Draw(gr);
    }
    public override bool ProcessMouseClick(NativeMouseEventArgs e)
    {
        // Only the burger and close buttons are hit-tested. A hit on either one is consumed and
        // returns true even if the press started elsewhere, but its event fires only when
        // lastMouseDownItem matches. Clicks anywhere else go to the base handler.
        ToolBarRendererBaseItem button = GetButton(e.X, e.Y);

        if (button == BurgerButton)
        {
            if (lastMouseDownItem == button)
                OnActionMouseClick?.Invoke();
            return true;
        }
        if (button == closeButton)
        {
            if (lastMouseDownItem == button)
                OnCloseMouseClick?.Invoke();
            return true;
        }

        return base.ProcessMouseClick(e);
    }


    /// <summary>
    /// Hover tracking covers only the burger and close buttons, because GetButton returns null
    /// everywhere else.
    /// </summary>
    public override bool ProcessMouseMove(NativeMouseEventArgs e)
    {
        ToolBarRendererBaseItem button = GetButton(e.X, e.Y);
        if (LastHoverItem != button)
            LastHoverItem = button;
        return base.ProcessMouseMove(e);
    }

    public override void ProcessMouseLeave(NativeMouseEventArgs obj)
    {
        LastHoverItem = null;
    }

    public override void ProcessMouseDown(NativeMouseEventArgs e)
    {
        ToolBarRendererBaseItem button = GetButton(e.X, e.Y);
        lastMouseDownItem = button;
        // When the panel is not selected, a press on the close button is not passed to the base
        // handler, though it is still recorded for click matching.
        if (Selected)
        {
            base.ProcessMouseDown(e);
            return;
        }
        else if (button != closeButton)
        {
            base.ProcessMouseDown(e);
        }
    }

    /// <summary>
    /// The setter resets the previous child's State to None and sets the new child to Hover, and it
    /// notifies the toolbar only when the item actually changes.
    /// </summary>
    private ToolBarRendererBaseItem LastHoverItem
    {
        get => lastHoverItem;
        set
        {
            if (value != lastHoverItem)
            {
                if (lastHoverItem != null)
                {
                    lastHoverItem.State = ToolBarRendererBaseItemState.None;
                }
                lastHoverItem = value;
                if (lastHoverItem != null)
                {
                    lastHoverItem.State = ToolBarRendererBaseItemState.Hover;
                }
                parentToolbar?.BGisDirty();
            }
        }
    }

    private ToolBarRendererBaseItem lastHoverItem;
    public void UpdateTextColor()
    {
        // A linking colour overrides the theme; without one, a selected panel uses the primary
        // text colour and an unselected one the secondary text colour.
        var color = LinkingColor == null
            ? Selected
                ? Application.Instance.Themes.SelectedTheme.PrimaryTextColor
                : Application.Instance.Themes.SelectedTheme.SecondaryTextColor
            : LinkingColor.Color;
        rebelLabel.ForeColor = color;
        parentToolbar?.BGisDirty();
    }

    /// <summary>
    /// The burger button is tested first; a rectangle set to Rectangle.Empty never contains a
    /// point.
    /// </summary>
    private ToolBarRendererBaseItem GetButton(int x, int y)
    {
        if (BurgerButton.ClientRectangle.Contains(x, y))
            return BurgerButton;
        if (closeButton.ClientRectangle.Contains(x, y))
            return closeButton;
        return null;
    }
    public override void OnThemeChanged()
    {
        base.OnThemeChanged();
        SelectedBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.PrimaryBackColor);
        if (closeButton != null)
        {
            closeButton.GlyphColor = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
            closeButton.GlyphHoverColor = Application.Instance.Themes.SelectedTheme.AccentTextColor;
        }
        if (BurgerButton != null)
        {
            BurgerButton.GlyphColor = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
            BurgerButton.GlyphHoverColor = Application.Instance.Themes.SelectedTheme.AccentTextColor;
        }
        UpdateTextColor();
    }
}
