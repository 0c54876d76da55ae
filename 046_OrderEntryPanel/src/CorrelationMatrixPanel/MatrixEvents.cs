using TradingPlatform.BusinessLayer;

namespace CorrelationMatrixPanel
{
    /// <summary>
    /// Method which will be executed while loading symbol by each thread
    /// </summary>
    /// <param name="symbolName">symbol name</param>
    /// <param name="index">symbol index</param>
    /// <param name="totalCount">total count of symbols</param>
    public delegate void LoaderAction(string symbolName, int index, int totalCount);
    /// <summary>
    /// Receives the historical data of one loaded symbol.
    /// </summary>
    public delegate void LoaderResponce(HistoricalData historicalData);

    public enum LoaderStatus
    {
        Ready,
        Loading
    }

    public enum MatrixStatus
    {
        Ready,
        Calculation
    }

    /// <summary>
    /// Cell role in the matrix: a diagonal cell pairs a symbol with itself, and a duplicate cell
    /// mirrors another cell.
    /// </summary>
    public enum CellState
    {
        Working,
        Dublicate,
        Diagonal
    }
}
