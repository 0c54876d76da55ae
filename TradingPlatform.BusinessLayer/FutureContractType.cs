namespace TradingPlatform.BusinessLayer;

/// <summary>A future's contract: a continuous (rolling) contract or one with a definite expiry.</summary>
public enum FutureContractType
{
    Definite,
    Continuous,
}
