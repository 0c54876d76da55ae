namespace KuCoinVendor
{
    using System.Reflection;

    /// <summary>
    /// The signature check the wrapper's static constructor calls, joined to the program's guard
    /// (049 App.Integrity.SignatureGuard): an unsigned file ends the program.
    /// </summary>
    internal static class SignatureValidator
    {
        public static void Validate(string path) => App.Integrity.SignatureGuard.EnsureSigned(path);
    }

    /// <summary>
    /// The same-publisher check of the wrapper's static constructor, joined to 049's AssemblyGuard.
    /// </summary>
    internal static class AssemblyPublisherValidator
    {
        public static void Validate(Assembly first, Assembly second) => App.Integrity.AssemblyGuard.EnsureSameIdentity(first, second);
    }
}
