using TradingPlatform.BusinessLayer.Abstractions.Misc;

namespace TradingPlatform.BusinessLayer;

/// <summary>A sessions template is the template its assignments name (the sessions manager's assignment screen).</summary>
public partial interface ISessionsContainer : IContainer
{
}
