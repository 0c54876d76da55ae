namespace 넌;

/// <summary>
/// The vendor's disguised signature guard (the class is not in the repository), joined to the program's guard: the
/// file at the path must carry the program's Authenticode signature, else the program ends.
/// </summary>
internal static class 넌낕
{
    internal static void 낿(string assemblyPath) => App.Integrity.SignatureGuard.EnsureSigned(assemblyPath);
}
