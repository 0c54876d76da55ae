/*
 * Adds ladder actions to the scalper hotkey set: centring the DOM, order size and predefined
 * quantities, order entry visibility, reduce-only mode, column fitting, and volume and liquidity
 * resets.
 */
using TradingPlatform.PresentationLayer.Plugins.Hotkeys;

namespace LadderViewPanelPlugins.HotKeys
{
    interface ILadderHotKeyHandler: IScalperHotKeyBaseHandler
    {
        // View
        void CenterDOM();

        // Setting        
        void SetOrderSize();
        /// <summary>
        /// Takes the index of the predefined quantity button.
        /// </summary>
        void SetPredefinedQnt(int buttonIndex);

        // Options
        void ResetRecentBidAskCumulativeTradeSize();
        void ShowHideOE();
        /// <summary>
        /// The only action that receives the triggering hotkey's information.
        /// </summary>
        void ToggleReduceOnlyMode(HotkeyInformation hotkeyInformation);

        // Other         
        void FitAllColumnsWidth();
        void ToggleShowTableOnly();
        void ResetVolumeAnalysis();
        void RestoreVolumeAnalysis();
        void ResetLiquidityChanges();
        void ResetLiquidityNumberOfChanges();
    }
}
