using TradingPlatform.BusinessLayer.Utils;

namespace CustomSessionsManagerScreen.CustomSessionsAssignmentScreen
{
    internal static class SymbolAssignmentTypeExtensions
    {
        /// <summary>The assignment type's description ("All", "Specific").</summary>
        public static string GetDescription(this SymbolAssignmentType value) => EnumExtensions.GetDescription(value);
    }
}
