/*
 * Class names (fx, cfd) and element ids for an instrument row: container, icon label, label,
 * description, remove button and template. Here DESCRIPTION holds a capitalized "Description".
 */
namespace PriceActionPlugin.Controllers.InstrumentController;

internal static class CLASS
{
    public const string FX = "fx";
    public const string CFD = "cfd";
}

internal static class ID
{
    public const string PARENT = "instrumentsContainer";
    public const string ICON_LABEL = "iconLabel";
    public const string LABEL = "label";
    public const string DESCRIPTION = "Description";
    public const string REMOVE_BUTTON = "remove";

    public const string TEMPLATE = "instrument";
}
