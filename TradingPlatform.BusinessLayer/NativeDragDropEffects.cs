namespace TradingPlatform.BusinessLayer;

[Flags]
public enum NativeDragDropEffects
{
    None = 0,
    Copy = 1,
    Move = 2,
    Link = 4,
    Scroll = int.MinValue,
    All = Copy | Move | Scroll,
}
