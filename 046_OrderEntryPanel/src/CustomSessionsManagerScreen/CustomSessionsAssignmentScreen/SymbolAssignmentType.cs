/*
 * Tells whether a custom session applies to all symbols or only to specific ones. The Description
 * texts are "All" and "Specific".
 */
using System.ComponentModel;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace CustomSessionsManagerScreen.CustomSessionsAssignmentScreen
{
    public enum SymbolAssignmentType
    {
        [Description("All")]
        All,
        [Description("Specific")]
        Specific,
    }
}
