namespace 낙;

/// <summary>Subscribing to and leaving the user activity observer's Changed event, under the names the trading side calls.</summary>
internal static class UserActivityObserverExtensions
{
    public static void 낿(this UserActivityObserver observer, Action handler) => observer.Changed += handler;

    public static void 낒(this UserActivityObserver observer, Action handler) => observer.Changed -= handler;
}
