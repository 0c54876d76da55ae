namespace TradingPlatform.BusinessLayer;

public sealed partial class Core
{
    private readonly Lazy<VendorsManager> vendors = new(() => new VendorsManager());

    /// <summary>The vendors of the program and their metadata.</summary>
    public VendorsManager Vendors => this.vendors.Value;
}
