using BacktestOptimizePanel.Model;
//using BacktesOptimizePanel.PresentationObject;
using System.Reflection;
using TradingPlatform.BusinessLayer;
//using TradingPlatform.BusinessLayer.Backtesting;
//using TradingPlatform.BusinessLayer.Strategies;
//using TradingPlatform.BusinessLayer.Strategies.Optimization;
//using TradingPlatform.BusinessLayer.Strategies.Templates.BarIndexSequence;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace BacktestOptimizePanel
{
	/// <summary>
	/// The member names are kept, so code that reads them by name still works.
	/// </summary>
	[Obfuscation(Exclude = true)]
	enum BacktestingState
	{
		Ready,
		Processing,
		Finished,
		Cancelling,
		Cancelled,
		Error,
		// the names the optimizer and the run read: nothing sets Pausing or Resuming; Preparing is a new result (its
		// constructor sets Ready)
		Pausing,
		Resuming,
		Preparing = Ready
	}

    /// <summary>
    /// Chooses which of the two workflows the panel runs.
    /// </summary>
    enum OptimizerPanelMode
    { 
        Backtest, 
        Optimize
    }
}
