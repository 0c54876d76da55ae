/*
 * Put/call filter: both, Call only or Put only.
 */
namespace OptionAnalyticsPanel.Business;

public enum OptionAnalyticsPutCallMode
{
    CallPut,

    Call,

    Put
}
