namespace TradingPlatform.BusinessLayer;

public sealed partial class Core
{
    private SymbolsMappingManager symbolsMapping;

    /// <summary>The user's symbol maps.</summary>
    public SymbolsMappingManager SymbolsMapping => this.symbolsMapping ??= new SymbolsMappingManager();
}
