/*
 * Draws the cluster toggle icon in the to-begin state area for charts whose cluster view is
 * visible. Its hint text switches between enabling and disabling the POC view, depending on the
 * command made by CreateChartCommand.
 */
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.VolumeAnalysis;
using static TradingPlatform.PresentationLayer.Plugins.Resources;

namespace TradingPlatform.PresentationLayer.Renderers.Chart;

public class ClusterChartStateRenderer : ChartToBeginRenderer
{
	private ICheckable clusterViewCommand;

	public ClusterChartStateRenderer(Chart chart)
		: base(chart)
	{
	}

	protected override IChartCommand CreateChartCommand()
	{
		ClusterMaxViewChartCommand clusterMaxViewChartCommand = new ClusterMaxViewChartCommand(base.Chart);
		// Kept as ICheckable so that DrawState can read IsActive for the hint text.
		this.clusterViewCommand = clusterMaxViewChartCommand;
		return clusterMaxViewChartCommand;
	}

	protected override void DrawState(System.Drawing.Graphics gr)
	{
		Color color = (IsHover ? ContentColorHover : ContentColor);
		// Moves the inherited rectangle 22 pixels up before drawing.
		tobeginRect.Y -= 22;
		// An empty theme colour gives a null brush or pen.
		SolidBrush backBrush = (BackgroungColor.IsEmpty ? null : new SolidBrush(BackgroungColor));
		Pen border = (BorderColor.IsEmpty ? null : new Pen(BorderColor));
		난.난낸.낿(gr, tobeginRect, 9, (this.clusterViewCommand.IsActive ? "Disable Cluster POC View" : "Enable Cluster POC View"), backBrush, color, border, rounding: false, stringFormat, Fonts.ChartIconsFont12, rectContainsAdjustment: false, shouldDrawText: false, 2);
	}

	protected override bool IsAllowedForCurrentChartType(Chart chart)
	{
		return chart.VolumeAnalysisRenderersSet.ClusterVisible;
	}
}
