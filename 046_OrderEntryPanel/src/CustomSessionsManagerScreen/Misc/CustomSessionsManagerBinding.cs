/*
 * Holds the binding keys for the custom sessions manager's commands and state. The first group
 * covers assigning, creating, editing, activating and cloning, plus the editing flag.
 */
namespace CustomSessionsManagerScreen.Misc
{
    static class CustomSessionsManagerBinding
    {
        /// <summary>
        /// Constant names and values differ here ("assignCommand", "createTemplatesCommand"), so
        /// bindings match by value.
        /// </summary>
        public const string CREATE_ASSIGNMENT_COMMAND = "assignCommand";
        public const string CREATE_TEMPLATE_COMMAND = "createTemplatesCommand";
        public const string EDIT_TEMPLATE_COMMAND = "editTemplateCommand";
        public const string SET_ACTIVE_COMMAND = "setActiveCommand";
        public const string CLONE_COMMAND = "cloneCommand";
        public const string IS_EDITING = "isEditing";

        /// <summary>
        /// Keys for one session template: adding and deleting sessions and holidays, the assignment
        /// type, whether assigning is allowed, and the error text for sessions and holidays.
        /// </summary>
        public const string ADD_SESSION_COMMAND = "addSessionCommand";
        public const string DELETE_SESSION_COMMAND = "deleteSessionCommand";
        public const string SYMBOL_ASSIGNMENT_TYPE = "symbolAssignmentType";
        public const string IS_ASSIGNING_ALLOWED = "isAssigningAllowed";
        public const string SESSIONS = "sessions";
        public const string HOLIDAYS = "holidays";
        public const string SESSIONS_ERROR = "sessionsError";
        public const string HOLIDAYS_ERROR = "holidaysError";
        public const string ADD_HOLIDAY_COMMAND = "addHolidayCommand";
        public const string DELETE_HOLIDAY_COMMAND = "deleteHolidayCommand";
    }
}
