using System.Reflection;

namespace 넌;

/// <summary>
/// The vendor's disguised same-build guard (the class is not in the repository), joined to the program's guard: the
/// vendor must have the core's product and version, else the program ends.
/// </summary>
internal static class 넌낲
{
    internal static void 낿(Assembly core, Assembly vendor) => App.Integrity.AssemblyGuard.EnsureSameIdentity(core, vendor);
}
