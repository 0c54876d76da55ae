// Absent from the repository: the info window's template renderers (how the panel follows the mouse), written from
// InfoWindowRenderer. (The templates that lay out and paint the items, written here before, are the repository's
// src/ChartInfo components now.)
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using InfoWindowCore;
using TradingPlatform.PresentationLayer.Renderers.Chart.InfoWindow;

namespace TradingPlatform.PresentationLayer.Renderers.Chart;

/// <summary>How the info panel follows the mouse: its hover and drag state, and where a move puts it (through its position calculator).</summary>
internal abstract class InfoWindowTemplateRenderer
{
    private readonly 난.IInfoWindowPlacement calculator;

    protected InfoWindowTemplateRenderer(난.IInfoWindowPlacement calculator) => this.calculator = calculator;

    public bool IsMouseIn { get => this.calculator.IsMouseIn; set => this.calculator.IsMouseIn = value; }
    public bool IsMouseLeaveChart { get => this.calculator.IsMouseLeaveChart; set => this.calculator.IsMouseLeaveChart = value; }
    public Point CurrentMousePosition { get => this.calculator.CurrentMousePosition; set => this.calculator.CurrentMousePosition = value; }
    public Point LastMouseMove { get => this.calculator.LastMouseMove; set => this.calculator.LastMouseMove = value; }

    /// <summary>Moves the panel's bounds for the mouse's last move and tells the docking that follows.</summary>
    public InfoWindowDockingType UpdateBounds(ref Rectangle bounds, InfoWindowDockingType docked, Rectangle designBounds, Rectangle contentBounds)
        => this.calculator.낿(ref bounds, docked, designBounds, contentBounds);
}

/// <summary>A panel dragged by the mouse, docking at the top or bottom edge or floating (the chart's InfoWindowPositionCalculator).</summary>
internal sealed class TemplateRenderer : InfoWindowTemplateRenderer
{
    public TemplateRenderer(ChartWindow window) : base(new InfoWindowPositionCalculator(window))
    {
    }
}

/// <summary>A panel attached to the cursor: beside the mouse, inside the window (the cluster chart's
/// ClusterInfoWindowManager places it; it stood here as a written calculator before).</summary>
internal sealed class ShortTemplate : InfoWindowTemplateRenderer
{
    public ShortTemplate(ChartWindow window) : base(new Cluster.ClusterInfoWindowManager(window))
    {
    }
}
