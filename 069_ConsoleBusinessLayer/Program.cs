namespace Console.BusinessLayer;

/// <summary>The backtest console's start: the runner listens on --address/--port; a stop request ends the process.</summary>
public static class Program
{
    public static void Main()
    {
        try
        {
            _ = new StrategyRunner();
        }
        catch (Exception ex)
        {
            System.Console.Error.WriteLine(ex.Message);
            Environment.Exit(1);
        }

        Thread.Sleep(Timeout.Infinite);
    }
}
