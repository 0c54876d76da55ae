// The names the VS link (Tests/Hooks/VSExtensionConnector) uses and nothing defines (two imported namespaces are empty). Their texts are hidden: each is a
// marker made from its own name (consistent between the link and whatever reads it).
namespace TradingPlatform.PresentationLayer.CommonExtensions
{
}

namespace AlvoTo.Modules.ServerStream.MessagePackSerializers
{
}

namespace TradingPlatform.PresentationLayer.Tests.Constants
{
    internal static class LocalEnvironment
    {
        /// <summary>Where the debugging console listens when the extension names no address: this machine.</summary>
        public const string VSConsoleListenerAddress = "localhost";
    }
}

namespace TradingPlatform.PresentationLayer
{
    internal static class MessageNotification
    {
        public static string Debug() => "{MessageNotification.Debug}";
    }

    /// <summary>The command that runs a strategy (its key in the parameters).</summary>
    internal static class ApplicationStrategyHandler
    {
        public const string RunStrategyCommand = "{ApplicationStrategyHandler.RunStrategyCommand}";
        public const string KeyAppParameterKey = "{ApplicationStrategyHandler.KeyAppParameterKey}";
    }

    /// <summary>The command that loads an indicator (its key in the parameters).</summary>
    internal static class ApplicationIndicatorHandler
    {
        public const string LoadIndicatorCommand = "{ApplicationIndicatorHandler.LoadIndicatorCommand}";
        public const string IndicatorLoadKeyParameterKey = "{ApplicationIndicatorHandler.IndicatorLoadKeyParameterKey}";
    }

    /// <summary>The backtest panel's name and the shared property holding its strategy.</summary>
    internal static class BacktestNames
    {
        public const string PanelStrategyKey = "{BacktestNames.PanelStrategyKey}";
        public const string ProgramElementKey = "{BacktestNames.ProgramElementKey}";
    }

    /// <summary>The shared property and parameter that carry a console's start options (065).</summary>
    internal static class ConsoleStartupArgs
    {
        public const string OptionsArg = "{ConsoleStartupArgs.OptionsArg}";
    }
}
