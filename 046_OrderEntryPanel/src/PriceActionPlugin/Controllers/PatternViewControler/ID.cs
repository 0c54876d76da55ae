/*
 * Element ids for a pattern row: template, parent container, label, lower-case description, and
 * the remove and settings buttons.
 */
namespace PriceActionPlugin.Controllers.PatternViewControler;

internal static class ID
{
    public const string TEMPLATE = "pattern";
    public const string PARENT = "patternsContainer";
    public const string LABEL = "label";
    public const string DESCRIPTION = "description";
    public const string REMOVE_BUTTON = "remove";
    public const string SETTINGS_BUTTON = "settings";
}
