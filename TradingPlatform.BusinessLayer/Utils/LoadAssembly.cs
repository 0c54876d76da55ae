using System.Reflection;
using System.Runtime.Loader;

namespace TradingPlatform.BusinessLayer.Utils;

public static class LoadAssembly
{
    /// <summary>
    /// Loads the assemblies that the assembly at that path references and that lie in its folder (and are not loaded
    /// yet), so a part's libraries come from the part's own folder. One that can't be loaded is logged and skipped.
    /// </summary>
    public static void LoadReferencedAssembly(string assemblyPath)
    {
        if (string.IsNullOrEmpty(assemblyPath) || !File.Exists(assemblyPath))
            return;

        string folder = Path.GetDirectoryName(assemblyPath);
        var assembly = AppDomain.CurrentDomain.GetAssemblies()
            .FirstOrDefault(a => !a.IsDynamic && string.Equals(a.Location, assemblyPath, StringComparison.OrdinalIgnoreCase));
        if (assembly == null)
            return;

        foreach (var reference in assembly.GetReferencedAssemblies())
        {
            if (AppDomain.CurrentDomain.GetAssemblies().Any(a => a.GetName().Name == reference.Name))
                continue;

            string file = Path.Combine(folder, reference.Name + ".dll");
            if (!File.Exists(file))
                continue;

            try
            {
                AssemblyLoadContext.Default.LoadFromAssemblyPath(file);
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex, $"Can't load {reference.Name}");
            }
        }
    }
}
