/*
 * Two parameter keys for the brackets popup: behavior and bindable.
 */
namespace OrderEntryPanel.Models.Misc;

public static class BracketsPopupParameter
{
    public const string BEHAVIOR = "behavior";
    public const string BINDABLE_VIEW = "bindable";
}
