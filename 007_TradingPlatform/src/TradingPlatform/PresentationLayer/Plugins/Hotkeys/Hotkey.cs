namespace TradingPlatform.PresentationLayer.Plugins.Hotkeys
{
    using System;
    using System.Collections.Generic;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Serialization;
    using TradingPlatform.BusinessLayer.Utils;

    /// <summary>
    /// Contains and describes hotkey.
    /// </summary>
    [Serializable]
    public abstract class Hotkey
    {
        /// <summary>
        /// Gets information about the hotkey.
        /// </summary>
        /// <value>Hotkey information.</value>
        private readonly HotkeyInformation _information;

        /// <summary>
        /// Gets information about the hotkey.
        /// </summary>
        /// <value>Hotkey information.</value>
        public HotkeyInformation Information => _information;

        /// <summary>
        /// Contains all native keys that have to be ignored for single hotkeys.
        /// </summary>
        public static readonly List<NativeKey> IgnoredSingleHotkeys = new List<NativeKey>
        {
            NativeKey.Left,
            NativeKey.Right,
            NativeKey.Up,
            NativeKey.Down,
            NativeKey.Enter,
            NativeKey.Escape,
            NativeKey.Back,
            NativeKey.NumLock,
            NativeKey.CapsLock,
            NativeKey.Scroll,
            NativeKey.Pause,
            NativeKey.Insert,
            NativeKey.Delete,
            NativeKey.PrintScreen,
            NativeKey.LWin,
            NativeKey.RWin,
            NativeKey.LeftAlt,
            NativeKey.RightAlt,
            NativeKey.LeftShift,
            NativeKey.RightShift,
            NativeKey.LeftCtrl,
            NativeKey.RightCtrl,
            NativeKey.Tab,
            NativeKey.Apps
        };

        /// <summary>
        /// Contains all native key pairs that have to be ignored for hutkeys.
        /// </summary>
        public static readonly List<(NativeKey key, NativeModifierKeys modifiers)> IgnoredHotkeys = new List<(NativeKey key, NativeModifierKeys modifiers)>
        {
            (NativeKey.C, NativeModifierKeys.Control),
            (NativeKey.A, NativeModifierKeys.Control),
            (NativeKey.V, NativeModifierKeys.Control),
            (NativeKey.Z, NativeModifierKeys.Control),
            (NativeKey.F4, NativeModifierKeys.Control),
            (NativeKey.OemTilde, NativeModifierKeys.Shift)
        };

        /// <summary>
        /// Information is set only here and is read-only afterwards. Hotkeys with the same key and
        /// modifiers compare equal through HotkeyInformation.
        /// </summary>
        protected Hotkey(HotkeyInformation hotkeyInfo)
        {
            _information = hotkeyInfo;
        }

        /// <summary>
        /// Does nothing by default. Subclasses override it to run the hotkey's action.
        /// </summary>
        public virtual void Action(object sender)
        {
        }
    }
}
