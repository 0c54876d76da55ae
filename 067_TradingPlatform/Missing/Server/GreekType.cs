// The Greek a GreekDataTopic sends (absent), written from its caller.
namespace TradingPlatform.RTD.Server;

internal enum GreekType
{
    IV,
    Delta,
    Gamma,
    Theta,
    Vega,
    Rho,
}
