/*
 * A three-point arc drawing that keeps 44 points: the 3 the user places plus 41 additional ones.
 */
using TradingPlatform.BusinessLayer.Chart;

#nullable disable
namespace TradingPlatform.PresentationLayer.Renderers.Chart;

public class ArcDataCacheTool : FillableDataCacheTool
{
  public override DrawingType Type => DrawingType.Arc3P; // was (DrawingType) 66: another enum's number

  /// <summary>
  /// 44 is MinPointsCount plus AdditionalPointsCount (3 + 41).
  /// </summary>
  public ArcDataCacheTool() => this.InitPoints(44);

  public override int MinPointsCount => 3;

  public override int MaxPointsCount => 3;

  public override int AdditionalPointsCount => 41;
}
