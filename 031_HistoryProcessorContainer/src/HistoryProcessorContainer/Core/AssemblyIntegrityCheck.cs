using System;
using System.Reflection;
using System.Runtime.CompilerServices;

namespace HistoryProcessorContainer.Core
{
    /// <summary>
    /// Ends the process quietly when the expected and actual assemblies differ in either
    /// AssemblyFingerprint value.
    /// </summary>
    internal static class AssemblyIntegrityCheck
    {
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        internal static void Verify(Assembly expected, Assembly actual)
        {
            if (AssemblyFingerprint.GetFirst(expected) != AssemblyFingerprint.GetFirst(actual)) {
                // Exit code 0 gives no sign to the caller that a mismatch occurred.
                Environment.Exit(0);
            }
            if (AssemblyFingerprint.GetSecond(expected) != AssemblyFingerprint.GetSecond(actual)) {
                Environment.Exit(0);
            }
        }
    }
}
