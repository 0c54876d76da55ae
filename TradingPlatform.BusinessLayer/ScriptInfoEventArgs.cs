namespace TradingPlatform.BusinessLayer;

/// <summary>Data of a script added, updated or deleted (the handler gets the script itself beside it).</summary>
public class ScriptInfoEventArgs : EventArgs
{
}
