/*
 * Ends the process with exit code 0 when two assemblies disagree on product name or on version,
 * compared as strings, so two nulls count as equal.
 */
using System;
using System.Reflection;
using System.Runtime.CompilerServices;

// ReSharper disable once CheckNamespace, IdentifierTypo, InconsistentNaming
namespace 냶
{
    internal static class AssemblyValidator
    {
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        internal static void Validate(
            Assembly first, Assembly second
        )
        {
            if (first.GetProduct() != second.GetProduct())
            {
                Environment.Exit(0);
            }

            if (first.GetVersion() != second.GetVersion())
            {
                Environment.Exit(0);
            }
        }
    }
}
