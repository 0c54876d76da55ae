namespace NotificationCenterPlugin.Model
{
    internal static class SelectItemValueComparison
    {
        /// <summary>Compares a selector item's value with a value (0 when they are equal), as the notification
        /// settings' pop-up placement selector asks.</summary>
        public static int CompareTo(this object value, object other)
        {
            if (Equals(value, other))
                return 0;
            if (value is IComparable comparable && other != null && value.GetType() == other.GetType())
                return comparable.CompareTo(other);
            return value == null ? -1 : 1;
        }
    }
}
