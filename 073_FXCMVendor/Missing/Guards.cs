using System.Reflection;

namespace 냎
{
    /// <summary>
    /// The static constructor's file check under its obfuscated name: 049's Authenticode signature guard. An unsigned
    /// file ends the program.
    /// </summary>
    internal static class 냎냍
    {
        internal static void 낿(string assemblyPath) => App.Integrity.SignatureGuard.EnsureSigned(assemblyPath);
    }

    /// <summary>
    /// The static constructor's same-build check under its obfuscated name: 049's product/version guard. Assemblies of
    /// another product or version end the program.
    /// </summary>
    internal static class 냎넋
    {
        internal static void 낿(Assembly first, Assembly second) => App.Integrity.AssemblyGuard.EnsureSameIdentity(first, second);
    }
}
