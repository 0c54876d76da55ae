/*
 * Groups four compile-time string constants whose camelCase values can be repeated wherever the
 * same key must be matched exactly.
 */
namespace ThemesManagerScreen.Misc
{
    internal static class ThemesManagerBinding
    {
        public const string IS_ANY_CHANGES = "isAnyChanges";
        public const string IS_DELETE_ALLOWED = "isDeleteAllowed";
        public const string IS_APPLY_CHANGES_ALLOWED = "isApplyChangesAllowed";
        public const string PROCEED_COMMAND = "proceedCommand";
    }
}
