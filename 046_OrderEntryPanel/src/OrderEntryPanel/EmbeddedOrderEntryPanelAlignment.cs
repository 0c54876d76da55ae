/*
 * The side an embedded order entry panel sits on: left or right.
 */
namespace OrderEntryPanel;

public enum EmbeddedOrderEntryPanelAlignment
{
    Left,
    Right
}
