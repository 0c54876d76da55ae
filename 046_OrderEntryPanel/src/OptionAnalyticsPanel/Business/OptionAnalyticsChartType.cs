/*
 * Values an option analytics chart can show: PL, Delta, Gamma, Theta, Vega and Rho.
 */
namespace OptionAnalyticsPanel.Business;

public enum OptionAnalyticsChartType
{
    PL,
    Delta,
    Gamma,
    Theta,
    Vega,
    Rho
}
