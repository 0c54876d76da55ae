using System.Reflection;

namespace 넌;

/// <summary>
/// The vendor's identity guard (the class is not in the repository): the vendor must belong to the same build as the
/// core it runs with (the same product, version and strong-name key). A mismatch ends the program.
/// </summary>
internal static class 넌낲
{
    internal static void 낿(Assembly core, Assembly vendor)
    {
        if (Product(core) != Product(vendor) || core.GetName().Version != vendor.GetName().Version)
            Environment.Exit(0);
        if (!(core.GetName().GetPublicKey() ?? Array.Empty<byte>()).AsSpan().SequenceEqual(vendor.GetName().GetPublicKey() ?? Array.Empty<byte>()))
            Environment.Exit(0);
    }

    private static string Product(Assembly assembly) => assembly.GetCustomAttribute<AssemblyProductAttribute>()?.Product;
}
