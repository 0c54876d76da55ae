// Stand-in for the hidden string table Messages: its texts are absent from the repository, so each member returns a marker
// made from its own name (nothing is decoded).
namespace TradingPlatform.PresentationLayer
{
    internal static class Messages
    {
        public const string AUTOUPDATE_EXE_FILE_DIAGNOSTICS = "{Messages.AUTOUPDATE_EXE_FILE_DIAGNOSTICS}";
        public const string AUTOUPDATE_RELATIVE_PATH = "{Messages.AUTOUPDATE_RELATIVE_PATH}";
        public const string ENUMERATING_VERSIONS = "{Messages.ENUMERATING_VERSIONS}";
        public const string ENUMERATING_VERSIONS_DELETE_SUCCESS = "{Messages.ENUMERATING_VERSIONS_DELETE_SUCCESS}";
        public const string ENUMERATING_VERSIONS_DELETING = "{Messages.ENUMERATING_VERSIONS_DELETING}";
        public const string EXTRACT_OUTPUT_PARAM = "{Messages.EXTRACT_OUTPUT_PARAM}";
        public const string EXTRACT_PARAM = "{Messages.EXTRACT_PARAM}";
        public const string EXTRACT_PARAM_SUFFIX = "{Messages.EXTRACT_PARAM_SUFFIX}";
        public const string FIELD_LENGTH = "{Messages.FIELD_LENGTH}";
        public const string FOLDER_BUILD = "{Messages.FOLDER_BUILD}";
        public const string FOLDER_VERSIONS = "{Messages.FOLDER_VERSIONS}";
        public const string FOUND_OLD_VERSIONS = "{Messages.FOUND_OLD_VERSIONS}";
        public const string FOUND_OLD_VERSIONS_SUFFIX = "{Messages.FOUND_OLD_VERSIONS_SUFFIX}";
        public const string PATH_PARAM = "{Messages.PATH_PARAM}";
        public const string PLATFORM_FOLDER = "{Messages.PLATFORM_FOLDER}";
        public const string PLATFORM_STARTUP = "{Messages.PLATFORM_STARTUP}";
        public const string PLATFORM_VERSION_FOLDER = "{Messages.PLATFORM_VERSION_FOLDER}";
        public const string PLATFORM_WIN32 = "{Messages.PLATFORM_WIN32}";
        public const string PLATFORM_WIN64 = "{Messages.PLATFORM_WIN64}";
        public const string REMOVING_OLD_VERSIONS = "{Messages.REMOVING_OLD_VERSIONS}";
        public const string REMOVING_OLD_VERSIONS_SUCCESS = "{Messages.REMOVING_OLD_VERSIONS_SUCCESS}";
        public const string UNEXPECTED_UPDATE_ERROR = "{Messages.UNEXPECTED_UPDATE_ERROR}";
        public const string UPDATER_BUILD_RELATIVE_PATH = "{Messages.UPDATER_BUILD_RELATIVE_PATH}";
        public const string UPDATER_SHORTCUT_DESCRIPTION = "{Messages.UPDATER_SHORTCUT_DESCRIPTION}";
        public const string UPDATER_STARTUP = "{Messages.UPDATER_STARTUP}";
        public const string UPDATES_EXTRACTION_DESCRIPTION = "{Messages.UPDATES_EXTRACTION_DESCRIPTION}";
        public const string UPDATES_UNABLE_TO_REMOVE_START_FILE = "{Messages.UPDATES_UNABLE_TO_REMOVE_START_FILE}";
        public const string UPDATES_VERSION_FOLDER_NOT_FOUND = "{Messages.UPDATES_VERSION_FOLDER_NOT_FOUND}";
        public const string UPDATE_COULD_NOT_EXTRACT = "{Messages.UPDATE_COULD_NOT_EXTRACT}";
        public const string UPDATE_DOWNLOAD_ERROR = "{Messages.UPDATE_DOWNLOAD_ERROR}";
        public const string UPDATE_URL_PATH = "{Messages.UPDATE_URL_PATH}";
        public const string UPDATE_VERSION_NOT_CHOSEN = "{Messages.UPDATE_VERSION_NOT_CHOSEN}";
        public const string VERSION_EXTENSION = "{Messages.VERSION_EXTENSION}";
    }
}
