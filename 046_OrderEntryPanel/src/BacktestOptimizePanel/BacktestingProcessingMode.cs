/*
 * Names the three ways a backtest can run: with speed control, step by step, or in the background.
 */
using BacktestOptimizePanel.Model;
using Newtonsoft.Json;
using TradingPlatform.BusinessLayer;
//using TradingPlatform.BusinessLayer.Backtesting;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;

namespace BacktestOptimizePanel
{
    enum BacktestingProcessingMode
    {
        SpeedControl,
        StepByStep,
        Background
    }
}
