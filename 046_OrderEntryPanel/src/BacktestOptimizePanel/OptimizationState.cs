using BacktestOptimizePanel.Model;
//using BacktesOptimizePanel.PresentationObject;
using TradingPlatform.BusinessLayer;
//using TradingPlatform.BusinessLayer.Backtesting;
//using TradingPlatform.BusinessLayer.Strategies;
//using TradingPlatform.BusinessLayer.Strategies.Optimization;
//using TradingPlatform.BusinessLayer.Strategies.Templates.BarIndexSequence;
using TradingPlatform.BusinessLayer.Utils;
//using TradingPlatform.PresentationLayer.Exceptions;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace BacktestOptimizePanel
{
    /// <summary>
    /// Optimization run states. A paused run can be resumed.
    /// </summary>
    enum OptimizationState
    {
        Ready,
        Processing,
        Paused,
        // the panel's names: finalizing, which nothing sets; not started (Ready)
        Finalizing,
        NotStarted = Ready
    }
}
