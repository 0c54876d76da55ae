namespace EmulatorBasedHelper;

/// <summary>
/// Says where a depth level's size comes from.
/// </summary>
public enum DomLevelSizeType
{
    Original,//use the original value
    Custom,//replace the value with a custom one
    // 007's simulation controls' names
    AsLastReadedSymbolDom = Original,
    ByPriceTickSize = Custom,
}
