/*
 * Holds the string keys for the alert editor's bindings: custom description, action after
 * execution, notification and its text, sound and its path, and an editing flag. These keys must
 * match their bound names exactly.
 */
namespace AlertsManagerPanel.Misc
{
    static class AlertsBinding
    {
        public const string USE_CUSTOM_DESCRIPTION = "useCustomDescription";
        public const string AFTER_EXECUTION_ACTION = "afterExecutionAction";
        public const string IS_SEND_NOTIFICATION_ENABLED = "isSendNotificationEnabled";
        public const string NOTIFICATION_TEXT = "notificationText";
        public const string IS_PLAY_SOUND_ENABLED = "isPlaySoundEnabled";
        public const string SOUND_PATH = "soundPath";
        public const string IS_EDITING_NOW = "isEditingNow";
    }
}
