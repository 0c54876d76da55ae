namespace TradingPlatform.BusinessLayer.Utils;

public static partial class Const
{
    /// <summary>The folder where scripts (strategies) keep their data: 046's backtest results and interrupted optimizations.</summary>
    public static string SCRIPTS_DATA_PATH => Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "TradingPlatform", "ScriptsData");
}
