namespace TradingPlatform.BusinessLayer;

/// <summary>A change of a volume analysis calculation's state or progress.</summary>
public class VolumeAnalysisTaskEventArgs : EventArgs
{
    public VolumeAnalysisCalculationState CalculationState { get; }

    public VolumeAnalysisTaskEventArgs(VolumeAnalysisCalculationState calculationState) => this.CalculationState = calculationState;
}
