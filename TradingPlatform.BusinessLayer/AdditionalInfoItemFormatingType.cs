namespace TradingPlatform.BusinessLayer;

/// <summary>How an additional info value is shown.</summary>
public enum AdditionalInfoItemFormatingType
{
    None,
    Double,
    Percent,
    Money,
    Currency = Money,
    /// <summary>The value as it is (no formatting).</summary>
    Default = None,
    /// <summary>An amount in the account's currency.</summary>
    DefaultCurrency = Money,
    NumberWithSeparator = Double,
    AssetAmount = 10,
    /// <summary>The value as it is (035's ProjectX name).</summary>
    NotFormated = None,
    AssetBalance = AssetAmount,
    /// <summary>An amount in the trading currency (011's MelviRio name).</summary>
    TradingValue = Money,
    /// <summary>A count or plain number (025's Deribit name).</summary>
    Number = Double,
    /// <summary>A numeric value (the details panels' name).</summary>
    Numeric = Double,
    /// <summary>A margin call state (text shown as it is).</summary>
    MarginCall = 20,
    /// <summary>A stop out state (text shown as it is).</summary>
    StopOut = 21,
    /// <summary>A manually triggered state (text shown as it is).</summary>
    ManuallyTriggered = 22,
    /// <summary>An amount in the asset the item names (CustomAssetID).</summary>
    CustomAsset = AssetAmount,
    // 022's futures account items: a count of orders or positions, a price-like amount
    Count = Double,
    Price = Double,
    // 022's account items: text shown as it is; an amount in the asset the item names
    OnlyString = None,
    Asset = AssetAmount,
    /// <summary>The value as it is (022's portfolio-margin counts).</summary>
    Normal = None,
}
