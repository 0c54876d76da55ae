/*
 * Chart model for TPO charts that sets session-boundary handling to Close, both on the model and
 * in every history request it creates. It reports ShowAllSessions as always false and makes
 * UpdateRangeRelation do nothing.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.ChartObjects;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.TPO
{
  public class TpoChartMvcModel : ChartMvcModel
  {
    public TpoChartMvcModel() => this.IsResetOnSessionBoundaryEnabled = NewBarOnSessionBoundaryType.Close;

    public override void UpdateRangeRelation()
    {
    }

    public override bool ShowAllSessions
    {
      get => false;
      // The setter still stores the value in the base class, but the getter ignores it.
      set => base.ShowAllSessions = value;
    }

    internal override HistoryRequestParameters CreateHistoryRequestParameters()
    {
      HistoryRequestParameters historyRequestParameters = base.CreateHistoryRequestParameters();
      historyRequestParameters.NewBarOnSessionBoundaryType = NewBarOnSessionBoundaryType.Close;
      return historyRequestParameters;
    }
  }
}
