namespace PoloniexVendor
{
    /// <summary>
    /// The static constructor's file check: the Authenticode signature guard of 049_AppIntegrity.
    /// An unsigned file ends the program.
    /// </summary>
    internal static class PreloadDll
    {
        internal static void SampleMethod(string assemblyPath) => App.Integrity.SignatureGuard.EnsureSigned(assemblyPath);
    }
}
