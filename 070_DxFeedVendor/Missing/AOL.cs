// The vendor's static constructor calls its integrity checks under these names; they are joined to the guard classes
// the part holds (src/SertificateValidatorShared): the Authenticode check of a file and the same-build check of two
// assemblies. Both end the program (Environment.Exit) when the check fails.
using System.Reflection;
using SertificateValidatorShared;

namespace DxFeedVendor
{
    internal static class AOL2
    {
        internal static void RegisterResolvingEvent(string assemblyPath) => SertificateValidator.CheckAssemblyCertificate(assemblyPath);
    }

    internal static class AOL
    {
        internal static void RegisterResolvingEvent(Assembly x, Assembly y) => AssembliesSameBuildValidator.CheckIsSameBuild(x, y);
    }
}
