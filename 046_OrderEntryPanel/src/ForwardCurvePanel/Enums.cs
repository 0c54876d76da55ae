namespace ForwardCurvePanel
{
    public enum ForwardCurvePanelViewType
    {
        ChartTable,
        Chart,
        Table
    }

    public enum ForwardCurvePanelCurveType
    {
        Price,
        TermStructure
    }

    public enum ForwardCurvePanelInputData
    {
        FuturesContracts,
        FirstContractSpread,
        SecondContractSpread,
        ThirdContractSpread
    }
}
