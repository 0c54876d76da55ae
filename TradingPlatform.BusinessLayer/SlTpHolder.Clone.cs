namespace TradingPlatform.BusinessLayer;

public partial class SlTpHolder : ICloneable
{
    public object Clone() => this.MemberwiseClone();
}
