namespace TradingPlatform.PresentationLayer.Renderers.LadderView
{
    /// <summary>
    /// The ladder's setting names (keys under which its states are saved and read back; Level2ModelBase,
    /// TradingObjectsRendererBase). Written from the callers: each key is its own name.
    /// </summary>
    public static partial class ScalperStrings
    {
        public const string MouseTradingLocked = nameof(MouseTradingLocked);
        public const string KeyBoardTradingActive = nameof(KeyBoardTradingActive);
    }
}
