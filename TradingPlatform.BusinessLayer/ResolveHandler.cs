using System.Reflection;

namespace TradingPlatform.BusinessLayer;

/// <summary>
/// Finds the dependencies of part assemblies that the runtime does not find by itself: it looks for the requested
/// assembly's file in the registered search folders.
/// </summary>
public static class ResolveHandler
{
    private static readonly object locker = new();
    private static readonly List<string> searchPaths = new();
    private static readonly HashSet<Assembly> registeredAssemblies = new();
    private static bool subscribed;

    /// <summary>Adds a folder to search (a file's path adds the folder that holds it).</summary>
    public static void AddSearchPath(string path)
    {
        if (string.IsNullOrEmpty(path))
            return;
        var folder = File.Exists(path) ? Path.GetDirectoryName(path) : path;
        if (string.IsNullOrEmpty(folder))
            return;
        lock (locker)
        {
            if (!searchPaths.Contains(folder, StringComparer.OrdinalIgnoreCase))
                searchPaths.Add(folder);
        }
    }

    /// <summary>Resolves the dependencies these assemblies request from the search folders.</summary>
    public static void RegisterDependencyResolve(params Assembly[] assemblies)
    {
        lock (locker)
        {
            foreach (var assembly in assemblies ?? Array.Empty<Assembly>())
                if (assembly != null)
                    registeredAssemblies.Add(assembly);
            if (subscribed)
                return;
            subscribed = true;
        }
        AppDomain.CurrentDomain.AssemblyResolve += OnAssemblyResolve;
    }

    private static Assembly OnAssemblyResolve(object sender, ResolveEventArgs args)
    {
        string[] folders;
        lock (locker)
        {
            if (args.RequestingAssembly != null && !registeredAssemblies.Contains(args.RequestingAssembly))
                return null;
            folders = searchPaths.ToArray();
        }

        var name = new AssemblyName(args.Name).Name;
        var loaded = AppDomain.CurrentDomain.GetAssemblies().FirstOrDefault(a => a.GetName().Name == name);
        if (loaded != null)
            return loaded;

        foreach (var folder in folders)
        {
            var file = Path.Combine(folder, name + ".dll");
            if (File.Exists(file))
                return Assembly.LoadFrom(file);
        }
        return null;
    }
}
