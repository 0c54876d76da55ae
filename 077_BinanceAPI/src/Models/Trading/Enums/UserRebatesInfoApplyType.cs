namespace BinanceAPI.Models.Trading.Enums;

/// <summary>
/// Values of the "type" parameter of the apiReferral/ifNewUser call. Trading is the value the USD-M
/// portfolio client sends for the same call (1).
/// </summary>
public static class UserRebatesInfoApplyType
{
    public const int Trading = 1;
}
