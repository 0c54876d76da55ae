/*
 * Declares the names the FX cell panel uses in its view. Class holds class-name strings and Id
 * holds element ids for the error message, quantity, buy and sell buttons, symbol lookup and edit
 * controls. PanelState tells normal mode from edit mode.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace FxCellPanel
{
    /// <summary>
    /// State and layout class names that the panel applies to its elements.
    /// </summary>
    public static class Class
    {
        public const string BLOCKED = "blocked";
        public const string OPEN = "open";
        public const string ACTIVE = "active";
        public const string HALF = "half";
        public const string FW = "fw";
    }

    /// <summary>
    /// Its namespace keeps this class separate from ExportScreenPlugin's Id.
    /// </summary>
    public static class Id
    {
        public const string ERROR_MESSAGE = "error_message";
        public const string ERROR_MESSGAE_TEXT = "error_message_text";
        public const string QUANTITY = "quantity";
        public const string RED_BUTTON = "redButton";
        public const string BLUE_BUTTON = "blueButton";

        public const string COLLAPSER = "collapser";
        public const string SPREAD = "spread";
        public const string CREATE_BUTTON = "createButton";
        /// <summary>
        /// The only value here with a colon-separated suffix, so it must be used exactly as
        /// written.
        /// </summary>
        public const string SYMBOL_LOOKUP = "symbol_lookup:value";
        public const string CANCEL_BUTTON = "cancelButton";
        public const string TIF = "tif";
        public const string NUMERIC = "numeric";
        public const string HIDDEN_BLOCK = "hiddenBlock";
        public const string EDIT = "edit";
        public const string BUY_SMALL = "buySmall";
        public const string BUY_BIG = "buyBig";
        public const string SELL_SMALL = "sellSmall";
        public const string SELL_BIG = "sellBig";
    }

    /// <summary>
    /// Switches the panel between trading and editing.
    /// </summary>
    enum PanelState
    {
        Normal,
        Edit
    }
}
