namespace TradingPlatform.BusinessLayer;

public partial class Trade : ITradingObject
{
}
