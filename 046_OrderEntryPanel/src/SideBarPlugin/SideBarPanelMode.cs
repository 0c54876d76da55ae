/*
 * Side bar modes: general or search. General is the default.
 */
namespace SideBarPlugin;

internal enum SideBarPanelMode
{
    General,
    Search
}
