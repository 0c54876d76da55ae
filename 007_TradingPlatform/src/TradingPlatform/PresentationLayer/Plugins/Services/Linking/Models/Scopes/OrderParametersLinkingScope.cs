/*
 * Order-parameters scope, disabled by default; its Id and Name strings come from g.qf.
 */
namespace TradingPlatform.PresentationLayer.Plugins.Services.Linking.Models.Scopes {
  public class OrderParametersLinkingScope : LinkingScope {
    public override string Id => g.qf.냎냑();

    public override string Name => g.qf.난넏();

    public override bool IsEnabledByDefault => false;
  }
}
