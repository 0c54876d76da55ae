/*
 * Symbol scope, enabled by default; its Id and Name strings come from g.qf.
 */
namespace TradingPlatform.PresentationLayer.Plugins.Services.Linking.Models.Scopes {
  public class SymbolLinkingScope : LinkingScope {
    public override string Id => g.qf.낰냋();

    public override string Name => g.qf.넄();

    public override bool IsEnabledByDefault => true;
  }
}
