/*
 * Tells the two ways a child leaves a tabbed grid panel: closing, or being excluded and moved.
 */
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.BusinessLayer;
using BindPanel.Misc;

namespace BindPanel
{
    enum TabbedGridPanelExcludingChildType
    {
        Closing,
        ExcludeAndMoving
    }
}
