namespace TradingPlatform.BusinessLayer;

/// <summary>Calls every handler of a delegate, each on its own: a failing handler is logged and the others still run.</summary>
public static class DelegateExtensions
{
    public static void InvokeSafely(this Delegate handler, params object[] args)
    {
        if (handler == null)
            return;

        foreach (var single in handler.GetInvocationList())
        {
            try
            {
                single.DynamicInvoke(args);
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex.InnerException ?? ex, nameof(InvokeSafely));
            }
        }
    }
}
