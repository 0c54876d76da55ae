/*
 * Vertical desk item kind: none, call strike below ATM, or put strike above ATM.
 */
namespace OptionAnalyticsPanel;

public enum OptionDeskVerticalItemType
{
    None,
    CallStrikeLessATM,
    PutStrikeMoreATM
}
