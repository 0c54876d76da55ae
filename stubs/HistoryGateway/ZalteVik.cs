// Stands in for: the maker's own historical-data vendor class (ZalteVik.ZalteVik; 016 ships only its helpers), which
// serves deep history from the maker's history server. That server is not here: Connect refuses, and the vendor holds
// no symbols, so no history is served through it.
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace ZalteVik;

public class ZalteVik : Vendor
{
    public const string NotAvailableText = "The historical-data server is not available";

    /// <summary>Which of the service's instruments the client wants.</summary>
    public Predicate<HistoryGateway.Client.Models.QInstrument> InstrumentsFilter { get; set; }

    public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
        => ConnectionResult.CreateFail(NotAvailableText);

    public override VolumeAnalysisMetadata GetVolumeAnalysisMetadata() => new();

    public override VendorVolumeAnalysisByPeriodResponse LoadVolumeAnalysis(VolumeAnalysisByPeriodRequestParameters requestParameters)
        => VendorVolumeAnalysisByPeriodResponse.CreateError(NotAvailableText);
}
