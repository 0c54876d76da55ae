/*
 * Declares the forward curve view layouts, the curve types and the input data choices.
 */
namespace ForwardCurvePanel
{
    public enum ForwardCurvePanelViewType
    {
        ChartAndTable,
        Chart,
        Table
    }

    public enum ForwardCurvePanelCurveType
    {
        Price,
        TermStructure
    }

    /// <summary>
    /// The futures contracts themselves, or spreads against the first, second or third contract.
    /// </summary>
    public enum ForwardCurvePanelInputData
    {
        FuturesContracts,
        FirstContractSpread,
        SecondContractSpread,
        ThirdContractSpread
    }
}
