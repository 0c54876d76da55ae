namespace TradingPlatform.BusinessLayer.Utils;

/// <summary>The program's fixed places and names.</summary>
public static class Const
{
    /// <summary>The folder the program runs from (where its parts are).</summary>
    public static string EXECUTING_FOLDER => AppContext.BaseDirectory;
}
