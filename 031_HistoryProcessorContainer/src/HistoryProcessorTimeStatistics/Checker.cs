using System;
using System.Dynamic;
using System.Reflection;
using System.Security.Cryptography;
using System.Runtime.CompilerServices;

using AuthenticodeExaminer;

namespace HistoryProcessorTimeStatistics;

/// <summary>
/// Provides enhanced security and integrity verification for trading platform plugins
/// </summary>
internal static class Checker
{
    /// <summary>
    /// Exits the process unless the plugin assembly has the same product and version as the core assembly
    /// </summary>
    /// <param name="coreAssembly">Core trading platform assembly for comparison</param>
    /// <param name="pluginAssembly">Trading plugin assembly to verify</param>
    [MethodImpl(MethodImplOptions.AggressiveInlining)]
    internal static void Check(Assembly coreAssembly, Assembly pluginAssembly)
    {
        // Product and version are compared as plain strings, so the versions must match exactly.
        // For example, "1.2" and "1.2.0" differ.
        if (coreAssembly.Product() != pluginAssembly.Product())
        {
            // Exit code zero ends the host process without reporting a failure.
            Environment.Exit(0);
        }

        if (coreAssembly.Version() != pluginAssembly.Version())
        {
            Environment.Exit(0);
        }
    }
}
