using System.Reflection;

namespace TradingPlatform.BusinessLayer;

public sealed partial class Core
{
    /// <summary>The program's name on the web (the product of its builds), used as the path of vendors' login addresses.</summary>
    public static string WebApplicationID => typeof(Core).Assembly.GetCustomAttribute<AssemblyProductAttribute>()?.Product ?? nameof(TradingPlatform);
}
