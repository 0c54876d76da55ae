/*
 * Icon controller visibility states: Visible, Hidden and HiddenDisplayed.
 */
namespace SideBarPlugin.ViewControllers;

public enum IconControllerVisibillity
{
    Visible,
    Hidden,
    HiddenDisplayed
}
