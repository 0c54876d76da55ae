using TradingPlatform.BusinessLayer.Licence;

namespace TradingPlatform.BusinessLayer;

public sealed partial class Core
{
    private readonly Lazy<LicencesManager> licences = new(() => new LicencesManager());

    /// <summary>The user's licence (its server is not here: the stand-in always refuses, so no rule is held).</summary>
    public LicencesManager Licences => this.licences.Value;
}
