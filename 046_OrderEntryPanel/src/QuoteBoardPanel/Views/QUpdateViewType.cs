/*
 * Update kinds for a view: Full or Values.
 */
namespace QuoteBoardPanel.Views;

internal enum QUpdateViewType
{
    Full,
    Values
}
