using System.Reflection;

namespace TradingPlatform.BusinessLayer.Utils;

/// <summary>
/// Answers a request for one of the given (already loaded) assemblies by its simple name with that assembly, whatever
/// version the request names, so a part built against another build of the program's assemblies still binds to them.
/// </summary>
public static class CompanyAssemblyResolver
{
    private static readonly Dictionary<string, Assembly> Assemblies = new(StringComparer.OrdinalIgnoreCase);
    private static bool hooked;

    public static void Initialize(params Assembly[] assemblies)
    {
        lock (Assemblies)
        {
            foreach (var assembly in assemblies ?? Array.Empty<Assembly>())
            {
                if (assembly != null)
                    Assemblies[assembly.GetName().Name] = assembly;
            }

            if (!hooked)
            {
                AppDomain.CurrentDomain.AssemblyResolve += OnAssemblyResolve;
                hooked = true;
            }
        }
    }

    private static Assembly OnAssemblyResolve(object sender, ResolveEventArgs args)
    {
        lock (Assemblies)
            return Assemblies.TryGetValue(new AssemblyName(args.Name).Name ?? string.Empty, out var assembly) ? assembly : null;
    }
}
