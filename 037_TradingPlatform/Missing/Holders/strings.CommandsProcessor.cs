// Stand-in for the hidden string table strings: its texts are absent from the repository, so each member returns a marker
// made from its own name (nothing is decoded).
namespace TradingPlatform.PresentationLayer
{
    internal static class strings
    {
        public const string Lock = "{strings.Lock}";
        public const string already_locked = "{strings.already_locked}";
        public const string already_unlocked = "{strings.already_unlocked}";
        public const string copied = "{strings.copied}";
        public const string renaming_workspace_error = "{strings.renaming_workspace_error}";
        public const string saving_the_workspace = "{strings.saving_the_workspace}";
        public const string screen_copied = "{strings.screen_copied}";
        public const string telegram = "{strings.telegram}";
        public const string the_workspace_is_locked = "{strings.the_workspace_is_locked}";
        public const string trading = "{strings.trading}";
        public const string vk = "{strings.vk}";
        public const string workspace_saved = "{strings.workspace_saved}";
        public const string workspace_saved_as = "{strings.workspace_saved_as}";
    }
}
