namespace GateIOVendor
{
    using System.Reflection;

    /// <summary>
    /// The static constructor's file check, under the name it calls: the part's own Authenticode guard
    /// (Utils.SignatureValidator). An unsigned file ends the program.
    /// </summary>
    internal static class AssemblySignature
    {
        internal static void Verify(string path) => Utils.SignatureValidator.EnsureSigned(path);
    }

    /// <summary>
    /// The static constructor's same-build check, under the name it calls: the part's own guard
    /// (Utils.AssemblyIntegrity); a product or version that differs ends the program.
    /// </summary>
    internal static class AssemblyBinding
    {
        internal static void Register(Assembly core, Assembly vendor) => Utils.AssemblyIntegrity.EnsureSameAssembly(core, vendor);
    }
}
