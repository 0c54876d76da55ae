using System.Reflection;

namespace BybitV5Vendor;

/// <summary>
/// The vendor's integrity guard (its class is not in the repository): the vendor's assembly must carry the same
/// signature (strong-name public key) and belong to the same build (product and version) as the core it runs with.
/// A mismatch ends the program.
/// </summary>
internal static class AssemblySignatureVerifier
{
    internal static void Verify(Assembly core, Assembly vendor)
    {
        if (!SameKey(core.GetName().GetPublicKey(), vendor.GetName().GetPublicKey()))
            Environment.Exit(0);
        if (Product(core) != Product(vendor) || core.GetName().Version != vendor.GetName().Version)
            Environment.Exit(0);
    }

    private static bool SameKey(byte[] first, byte[] second)
        => (first ?? Array.Empty<byte>()).AsSpan().SequenceEqual(second ?? Array.Empty<byte>());

    private static string Product(Assembly assembly) => assembly.GetCustomAttribute<AssemblyProductAttribute>()?.Product;
}
