/*
 * Account scope, enabled by default; its Id and Name strings come from g.qf.
 */
namespace TradingPlatform.PresentationLayer.Plugins.Services.Linking.Models.Scopes {
  public class AccountLinkingScope : LinkingScope {
    public override string Id => g.qf.낰냼();

    public override string Name => g.qf.낺();

    public override bool IsEnabledByDefault => true;
  }
}
