/*
 * Static strings that are joined to element ids to address child elements (checkbox, play, browse,
 * reset and path input), plus an item template id and a label property name.
 */
namespace 난
{
    internal static class ElementIds
    {
        public static string CheckBoxSuffix = g.qf.냶냢()
                , LabelPropertyName = g.qf.냶냙()
                , PlayButtonSuffix = g.qf.냶넅()
                , PathInputSuffix = g.qf.냶냑()
                , BrowseButtonSuffix = g.qf.냶나()
                , ItemsContainerSuffix = g.qf.냶넍()
                , ItemTemplateId = g.qf.냶냅()
                , ResetButtonSuffix = g.qf.냶낞();
    }
}
