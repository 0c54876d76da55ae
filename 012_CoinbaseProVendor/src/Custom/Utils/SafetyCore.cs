/*
 * Ends the process with exit code 0 when two assemblies differ in product name or in product
 * version, as read by the Environments helpers.
 */
using System;
using System.Runtime.CompilerServices;
using System.Reflection;

namespace Custom.Utils
{
    internal static class SafetyCore
    {
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        internal static void CheckAssembly(Assembly current, Assembly target)
        {
            // Two null names compare equal, so assemblies that both lack the attribute pass this
            // check.
            if (current.GetProductName() != target.GetProductName())
                Environment.Exit(0);

            if (current.GetProductVersion() != target.GetProductVersion())
                Environment.Exit(0);
        }
    }
}
