/*
 * Draws a zoom-in and a zoom-out button in the bottom right corner of its Rectangle. It turns
 * clicks, double-clicks and mouse-wheel steps into zoom commands sent to the command processor.
 * Draw gives the buttons their Bounds and Enabled state, and the mouse handlers test against those
 * last drawn bounds, so hover and clicks follow the most recent paint. Wheel handling matches the
 * wheel settings in Utils against the exact modifier keys held.
 */
using System;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ChartZooms.Buttons;

namespace TradingPlatform.PresentationLayer.Renderers.Chart;

public class ChartZoomRenderer : ChartBaseRenderer
{
	private ZoomOutButton zoomOutButton;

	private ZoomInButton zoomInButton;

	private readonly IScrollableChart chart;

	private readonly IChartCommandProcessor commandProcessor;

	private IModifierKeys modifierKeys;

	public Rectangle Rectangle;

	public const int BUTTONS_SIZE = 20;

	private Brush backBrush;

	private Brush defaultScaleBackBrush;

	private readonly ZoomInChartCommand zoomInCommand;

	private readonly ZoomOutChartCommand zoomOutCommand;

	private readonly ChartBaseScaleRendererSettings scaleRendererSettings;

	public new int Width => 40;

	public ChartZoomRenderer(IScrollableChart chart, IChartCommandProcessor commandProcessor, IModifierKeys modifierKeys, ChartBaseScaleRendererSettings timeScaleRendererSettings)
	{
		// The buttons are created before ThemeChanged runs below, so it can apply their theme. The
		// scale's text brush becomes their non-hover glyph colour.
		this.zoomOutButton = new ZoomOutButton(timeScaleRendererSettings?.scaleBackBrush, timeScaleRendererSettings?.scaleTextBrush);
		this.zoomOutButton.Click += ZoomOut;
		this.zoomInButton = new ZoomInButton(timeScaleRendererSettings?.scaleBackBrush, timeScaleRendererSettings?.scaleTextBrush);
		this.zoomInButton.Click += ZoomIn;
		this.chart = chart;
		this.commandProcessor = commandProcessor;
		this.modifierKeys = modifierKeys;
		ThemeChanged(applyToTable: true);
		// These command instances are only read for Enabled in Draw; every zoom that is executed
		// uses a fresh instance.
		this.zoomInCommand = new ZoomInChartCommand(this.chart, isMainStep: false, stickToCursor: false);
		this.zoomOutCommand = new ZoomOutChartCommand(this.chart, isMainStep: false, sticktoCurstor: false);
		this.scaleRendererSettings = timeScaleRendererSettings;
	}

	public override void Draw(System.Drawing.Graphics gr, ChartWindow window, ChartWindowsContainerBase windowsContainer, object advParams = null)
	{
		if (!Visible)
		{
			return;
		}
		base.Draw(gr, window, windowsContainer, advParams);
		// Fills the strip right of the window's client area, PaddingRight - 1 pixels wide and as
		// tall as the renderer, with the scale background or the theme fallback.
		gr.FillRectangle(this.scaleRendererSettings?.scaleBackBrush ?? this.defaultScaleBackBrush, new System.Drawing.Rectangle(window.ClientRectangle.Right + 1, Rectangle.Y, window.PaddingRight - 1, Rectangle.Height));
		// Buttons are placed right to left with a 3-pixel gap, 5 pixels above the bottom. With
		// Rectangle.Right 500 and Bottom 300, zoom in lands at (477, 275) and zoom out at (454,
		// 275).
		int num = 3;
		int num2 = Rectangle.Right;
		num2 -= BUTTONS_SIZE + num;
		// Each paint copies the command's Enabled into the button, so the button's look follows
		// the chart state.
		this.zoomInButton.Enabled = this.zoomInCommand.Enabled;
		this.zoomInButton.Bounds = new Rectangle(num2, Rectangle.Bottom - BUTTONS_SIZE - 5, BUTTONS_SIZE, BUTTONS_SIZE);
		this.zoomInButton.Draw(gr);
		num2 -= BUTTONS_SIZE + num;
		this.zoomOutButton.Enabled = this.zoomOutCommand.Enabled;
		this.zoomOutButton.Bounds = new Rectangle(num2, Rectangle.Bottom - BUTTONS_SIZE - 5, BUTTONS_SIZE, BUTTONS_SIZE);
		this.zoomOutButton.Draw(gr);
	}

	public override bool ProcessMouseDown(ChartMouseNativeEventArgs e)
	{
		if (e.Button != MouseButtons.Left)
		{
			return false;
		}
		// Both buttons are tried, but PerformClick fires only for the one marked hovered by the
		// last mouse move. The press counts as handled when either button is hovered.
		this.zoomInButton.PerformClick();
		this.zoomOutButton.PerformClick();
		return this.zoomInButton.IsHovered || this.zoomOutButton.IsHovered;
	}

	public override bool ProcessMouseDoubleClick(ChartMouseNativeEventArgs e)
	{
		// A double-click goes through the same press logic, so it gives one zoom step of its own.
		return ProcessMouseDown(e);
	}

	public override bool ProcessMouseMove(ChartMouseNativeEventArgs e)
	{
		this.zoomInButton.UpdateHover(e.Location);
		this.zoomOutButton.UpdateHover(e.Location);
		// Hovering over a button consumes the move; otherwise the base renderer handles it.
		return this.zoomInButton.IsHovered || this.zoomOutButton.IsHovered || base.ProcessMouseMove(e);
	}

	public override bool ProcessMouseWheel(NativeMouseEventArgs e)
	{
		// Each wheel setting applies only when the held modifiers match it exactly. Ctrl+Shift
		// matches only the Shift+Ctrl setting, and a combination such as Ctrl+Alt matches none and
		// falls through to return false.
		if ((Utils.ChartMouseWheelAction == ChartMouseWheelAction.Zoom && this.modifierKeys.ModifierKeys == NativeModifierKeys.None) || (Utils.ChartMouseWheelActionCTRL == ChartMouseWheelAction.Zoom && this.modifierKeys.ModifierKeys == NativeModifierKeys.Control) || (Utils.ChartMouseWheelActionShift == ChartMouseWheelAction.Zoom && this.modifierKeys.ModifierKeys == NativeModifierKeys.Shift) || (Utils.ChartMouseWheelActionShiftCtrl == ChartMouseWheelAction.Zoom && this.modifierKeys.ModifierKeys == (NativeModifierKeys.Control | NativeModifierKeys.Shift)))
		{
			// Any positive delta zooms in; zero or a negative delta zooms out.
			if (e.Delta > 0)
			{
				this.commandProcessor?.ExecuteCommand(new ZoomInChartCommand(this.chart, isMainStep: false, stickToCursor: false));
			}
			else
			{
				this.commandProcessor?.ExecuteCommand(new ZoomOutChartCommand(this.chart, isMainStep: false, sticktoCurstor: false));
			}
			return true;
		}
		// Same tests for the cursor-anchored mode: these wheel zooms pass stickToCursor true,
		// while plain Zoom passes false.
		if ((Utils.ChartMouseWheelAction == ChartMouseWheelAction.ZoomToCursor && this.modifierKeys.ModifierKeys == NativeModifierKeys.None) || (Utils.ChartMouseWheelActionCTRL == ChartMouseWheelAction.ZoomToCursor && this.modifierKeys.ModifierKeys == NativeModifierKeys.Control) || (Utils.ChartMouseWheelActionShift == ChartMouseWheelAction.ZoomToCursor && this.modifierKeys.ModifierKeys == NativeModifierKeys.Shift) || (Utils.ChartMouseWheelActionShiftCtrl == ChartMouseWheelAction.ZoomToCursor && this.modifierKeys.ModifierKeys == (NativeModifierKeys.Control | NativeModifierKeys.Shift)))
		{
			if (e.Delta > 0)
			{
				this.commandProcessor?.ExecuteCommand(new ZoomInChartCommand(this.chart, isMainStep: false, stickToCursor: true));
			}
			else
			{
				this.commandProcessor?.ExecuteCommand(new ZoomOutChartCommand(this.chart, isMainStep: false, sticktoCurstor: true));
			}
			return true;
		}
		return false;
	}

	public override void ThemeChanged(bool applyToTable)
	{
		base.ThemeChanged(applyToTable);
		// Rebuilds the renderer's own brushes from the selected theme, then lets each button
		// rebuild its themed pens and brushes.
		this.backBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.SecondaryBackColor);
		this.defaultScaleBackBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.SecondaryBackColor);
		this.zoomInButton?.ApplyTheme();
		this.zoomOutButton?.ApplyTheme();
	}

	internal override string GetToolTip(ChartMouseNativeEventArgs a)
	{
		if (!Visible)
		{
			return null;
		}
		if (this.zoomInButton.Bounds.Contains(a.Location))
		{
			return loc._("Zoom Out", null, TranslationSource.BaloonHint);
		}
		if (this.zoomOutButton.Bounds.Contains(a.Location))
		{
			return loc._("Zoom In", null, TranslationSource.BaloonHint);
		}
		return null;
	}

	private void ZoomIn()
	{
		// Button clicks pass isMainStep true, unlike wheel zooms, which pass false.
		this.commandProcessor?.ExecuteCommand(new ZoomInChartCommand(this.chart, isMainStep: true, stickToCursor: false));
	}

	private void ZoomOut()
	{
		this.commandProcessor?.ExecuteCommand(new ZoomOutChartCommand(this.chart, isMainStep: true, sticktoCurstor: false));
	}
}
