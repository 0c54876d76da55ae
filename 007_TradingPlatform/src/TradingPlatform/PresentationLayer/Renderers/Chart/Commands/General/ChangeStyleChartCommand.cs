/*
 * Represents one drawing style as a checkable, undoable chart command. Execute records the model's
 * current style, then sends a Style command with this style through the chart controller. Undo
 * sends the recorded style back the same way, and Redo simply runs Execute again. _previousStyle
 * is set nowhere but Execute, so Undo restores a meaningful style only after at least one Execute.
 */
using System;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Renderers.Chart.TPO;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General;

public class ChangeStyleChartCommand : IChartCommand, ICheckable, IUndoRedo
{
    private TradingPlatform.PresentationLayer.Renderers.Chart.Chart _chart;

    private readonly ChartDrawingType _style;

    /// <summary>
    /// Overwritten on every Execute, including the one Redo makes, so it always holds the style
    /// that was current just before the latest apply.
    /// </summary>
    private ChartDrawingType _previousStyle;

    public bool IsActive
    {
        get
        {
            if (_chart != null)
            {
                // The checked state is read from the main price renderer's drawing type, while
                // Execute reads the previous style from the model.
                return _chart.mainPriceRenderer.ChartDrawingType == _style;
            }
            return false;
        }
    }

    public bool Visible
    {
        get
        {
            if (_chart == null || _chart is TPOChart)
            {
                return false;
            }
            List<ChartDrawingType> allowedStyles = _chart.Model.GetAllowedStyles();
            // With a single allowed style there is nothing to switch to, so every style item is
            // hidden. Otherwise only styles in the allowed list are shown.
            if (allowedStyles.Count == 1)
            {
                return false;
            }
            return allowedStyles.Contains(_style);
        }
    }

    public bool Enabled => _chart != null;

    public string VisualName => _style.GetDescription();

    public ChangeStyleChartCommand(TradingPlatform.PresentationLayer.Renderers.Chart.Chart chart, ChartDrawingType style)
    {
        _chart = chart;
        _style = style;
    }

    public void Execute()
    {
        _previousStyle = _chart.Model.ChartDrawingType;
        _chart.Controller.ExecuteCommand(new ChartMvcCommand(ModelDataType.Style), _style);
    }

    public bool CanUndo()
    {
        // A null chart makes the null-coalescing default true, which is negated to false. A chart
        // marked as going to dispose also yields false.
        return !(_chart?.GoingToDispose ?? true);
    }

    public void Undo()
    {
        _chart.Controller.ExecuteCommand(new ChartMvcCommand(ModelDataType.Style), _previousStyle);
    }

    public bool CanRedo()
    {
        return !(_chart?.GoingToDispose ?? true);
    }

    public void Redo()
    {
        Execute();
    }

    public void Dispose()
    {
        _chart = null;
    }
}
