/*
 * Compares the product name and then the version of two assemblies, and ends the process with exit
 * code 0 at the first mismatch.
 */
#nullable enable
using System;
using System.Reflection;
using System.Runtime.CompilerServices;

namespace HistoryProcessorContainer.Integrity;

internal static class AssemblyIdentityVerifier
{
    [MethodImpl(MethodImplOptions.AggressiveInlining)]
    internal static void Verify(Assembly first, Assembly second)
    {
        string? firstProduct = first.GetProduct();
        string? secondProduct = second.GetProduct();
        // Two null values compare equal here, so assemblies that both lack the attribute pass this
        // check.
        if (firstProduct != secondProduct)
        {
            Environment.Exit(0);
        }

        string? firstVersion = first.GetVersion();
        string? secondVersion = second.GetVersion();
        if (firstVersion != secondVersion)
        {
            Environment.Exit(0);
        }
    }
}
