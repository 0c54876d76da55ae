namespace TradingPlatform.BusinessLayer;

/// <summary>What a symbol's volume counts.</summary>
public enum SymbolVolumeType
{
    /// <summary>The traded quantity.</summary>
    Volume,
    /// <summary>The number of trades.</summary>
    Ticks,
    /// <summary>The traded quantity, in units of the product.</summary>
    Units = Volume,
    NotSupported = 2,
    /// <summary>Volumes in whole units (shares).</summary>
    Integer = 3,
    /// <summary>The traded quantity, in contracts.</summary>
    Contracts = Volume,
    /// <summary>The traded quantity, in the base asset.</summary>
    Base = Volume,
    Quantity = Volume,
    Simple = Volume,
    /// <summary>Volumes in whole units (035's Oanda name).</summary>
    Shares = Integer,
    // names 035's QUAREVIA vendor uses
    Lot = Volume,
    Currency = 4,
    // 046's time and sales: a symbol whose trades carry real volume (not ticks)
    TRUE_VOLUME = Volume,
    Unknown = 5, // the volume profile's fields for no particular symbol
    Unspecified = 400, // the POC line without a symbol: no volume type known
    Default = 401, // the custom profile before it takes its symbol's volume type
    // the chart renderers' names: volume in the quote currency; the total of all volume kinds
    Quote = Currency,
    Total = 6,
    // the chart's volume command's name: a symbol without volume
    None = 50,
    // the volume-analysis screen's side profile: volume in the base asset
    BaseVolume = Volume,
}
