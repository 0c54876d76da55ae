/*
 * Base class for numeric chart scales. It holds the dock side, size and screen rectangle, and
 * gives the horizontal and vertical renderers their tick helpers. CalcStep turns a wanted pixel
 * spacing into a data step snapped to the nearest entry of a descending table, and CalcStart
 * aligns the first tick to that step. FormatValue turns values into labels with the per-axis
 * format from settings.
 */
using System;
using System.Drawing;
using TradingPlatform.BusinessLayer;

#nullable disable
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
  public class ChartNumberScaleRenderer : 
    ChartBaseScaleRenderer,
    IChartDockableRenderer
  {
    private DockStyle docking;
    private Size size;
    /// <summary>
    /// Must stay sorted in descending order, because CalcStep's neighbour search depends on it. A
    /// raw step below the last entry, exactly equal to the first, or NaN matches no entry and keeps
    /// the default of 10.
    /// </summary>
    private static double[] fixedSteps = new double[]
    {
      1E+10,
      5E+09,
      1E+09,
      5E+08,
      1E+08,
      5E+07,
      1E+07,
      5000000.0,
      1000000.0,
      500000.0,
      100000.0,
      50000.0,
      20000.0,
      10000.0,
      5000.0,
      2000.0,
      1000.0,
      500.0,
      200.0,
      100.0,
      50.0,
      20.0,
      10.0,
      7.5,
      5.0,
      2.5,
      1.0,
      0.5,
      0.2,
      0.1,
      0.05,
      0.02,
      0.01,
      0.005,
      0.002,
      0.001,
      0.0005,
      0.0002,
      0.0001,
      5E-05,
      2E-05,
      1E-05,
      5E-06,
      2E-06,
      1E-06,
      5E-07,
      2E-07,
      1E-07,
      5E-08,
      2E-08,
      1E-08,
      5E-09,
      2E-09,
      1E-09,
      5E-10,
      2E-10,
      1E-10,
      5E-11,
      2E-11,
      1E-11,
      5E-12,
      2E-12,
      1E-12
    };
    /// <summary>
    /// Used as the rounding unit for the step when a caller passes no minChange.
    /// </summary>
    private static readonly Decimal DefaultMinChange = 1E-09M;
    protected Rectangle rectangle;
    protected ChartNumberScaleRendererSettings settings;

    public virtual DockStyle Docking
    {
      get => this.docking;
      set => this.docking = value;
    }

    public virtual Size Size
    {
      get => this.size;
      set => this.size = value;
    }

    public virtual Rectangle Rectangle
    {
      get => this.rectangle;
      set => this.rectangle = value;
    }

    public ChartNumberScaleRenderer(ChartNumberScaleRendererSettings settings)
      : base((ChartBaseScaleRendererSettings) settings)
    {
      this.settings = settings;
      this.ThemeChanged(true);
    }

    protected virtual double[] FixedSteps => ChartNumberScaleRenderer.fixedSteps;

    protected virtual double CalcStep(
      double maxV,
      double minV,
      double maxC,
      double minC,
      int itemheight = 38,
      Decimal? minChange = null)
    {
      double num1 = 10.0;
      double[] fixedSteps = this.FixedSteps;
      // Raw step = data units per pixel × itemheight. Example: 25 px per item with 100 units over
      // 500 px gives 5.0, which matches the 5.0 entry exactly.
      double num2 = (double) itemheight * (maxV - minV) / (maxC - minC);
      if (num2 > fixedSteps[0])
      {
        num1 = fixedSteps[0];
      }
      else
      {
        for (int index = 1; index < fixedSteps.Length; ++index)
        {
          if (num2 >= fixedSteps[index] && num2 < fixedSteps[index - 1])
          {
            // Picks whichever neighbouring entry is closer; a tie goes to the smaller one.
            if (num2 - fixedSteps[index] > fixedSteps[index - 1] - num2)
            {
              num1 = fixedSteps[index - 1];
              break;
            }
            num1 = fixedSteps[index];
            break;
          }
        }
      }
      return (double) Numeric.RoundTo((Decimal) num1, minChange ?? ChartNumberScaleRenderer.DefaultMinChange);
    }

    protected double CalcStart(double step, double minV)
    {
      double num = 1.0 / step;
      // Rounds minV to the nearest multiple of step, so the first tick can lie above minV.
      // Example: step 0.5 and minV 12.3 give 24.6, which rounds to 25, so the start is 12.5.
      // Math.Round sends exact halves to the even integer.
      return Math.Round(minV * num) / (double) num;
    }

    protected virtual string FormatValue(double value, AxisTypes axis = AxisTypes.AxisY)
    {
      // Without settings, a fixed built-in format string is used.
      return value.ToString(this.settings == null ? g.qf.넄냰() : this.settings.GetFormat(axis));
    }
  }
}
