namespace AlphaVantageVendor
{
    /// <summary>
    /// The static constructor's integrity checks, named here Librar: joined to 049_AppIntegrity's guards. An unsigned
    /// file, or a core of another product/version, ends the program.
    /// </summary>
    internal static class Librar
    {
        internal static void Precompile(string assemblyPath) => App.Integrity.SignatureGuard.EnsureSigned(assemblyPath);

        internal static void InitializeAssembly(System.Reflection.Assembly core, System.Reflection.Assembly vendor) => App.Integrity.AssemblyGuard.EnsureSameIdentity(core, vendor);
    }
}
