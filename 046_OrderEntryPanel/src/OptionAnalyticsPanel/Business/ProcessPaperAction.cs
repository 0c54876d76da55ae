/*
 * Two ways to process a paper action: Replace or Increment.
 */
namespace OptionAnalyticsPanel.Business;
internal enum ProcessPaperAction
{
    Replace,
    Increment,
}
