/*
 * Holds lowercase event attribute names as string constants, in the same form as HTML event
 * handler attributes such as onclick.
 */
namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// This class is provide structure for work with native events.
    /// </summary>
    public static partial class JavaScriptEvents
    {
        public const string ON_CLICK = "onclick";
        /// <summary>
        /// This holds the same string as ON_CLICK, so either name refers to the same event.
        /// </summary>
        public const string OnClick = ON_CLICK; // the name the table filter editors use
        public const string ON_CHANGE = "onchange";
        public const string ON_INPUT = "oninput";
        public const string ON_FOCUS = "onfocus";
        public const string ON_MOUSE_DOWN = "onmousedown";
        public const string ON_MOUSE_MOVE = "onmousemove";
        /// <summary>
        /// The wheel constant is the string onwheel, not onmousewheel.
        /// </summary>
        public const string ON_MOUSE_WHEEL = "onwheel";
        public const string ON_DOUBLE_CLICK = "ondblclick";
        public const string ON_CONTEXT_MENU = "oncontextmenu";
        public const string ON_BLUR = "onblur";
        public const string ON_KEY_PRESS = "onkeypress";
        public const string ON_KEY_DOWN = "onkeydown";
        public const string ON_KEY_UP = "onkeyup";
        public const string ON_MOUSE_UP = "onmouseup";
        public const string ON_MOUSE_LEAVE = "onmouseleave";
        public const string ON_MOUSE_ENTER = "onmouseenter";
        /// <summary>
        /// onhold and oncustomevent are not among the standard DOM event names.
        /// </summary>
        public const string ON_HOLD = "onhold";
        public const string ON_CUSTOM_EVENT = "oncustomevent";
    }
}
