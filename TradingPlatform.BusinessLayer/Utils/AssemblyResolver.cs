using System.Reflection;

namespace TradingPlatform.BusinessLayer.Utils;

/// <summary>
/// Lets the runtime find the program's assemblies beside a given file: an assembly the runtime cannot find by itself
/// is loaded from the folder of each file registered through Initialize.
/// </summary>
public static partial class AssemblyResolver
{
    private static readonly object Locker = new();
    private static readonly List<string> Folders = new();
    private static bool hooked;

    public static void Initialize(string assemblyLocation)
    {
        var folder = string.IsNullOrEmpty(assemblyLocation) ? null : Path.GetDirectoryName(assemblyLocation);
        if (string.IsNullOrEmpty(folder))
            return;

        lock (Locker)
        {
            if (!Folders.Contains(folder))
                Folders.Add(folder);

            if (!hooked)
            {
                AppDomain.CurrentDomain.AssemblyResolve += OnAssemblyResolve;
                hooked = true;
            }
        }
    }

    private static Assembly OnAssemblyResolve(object sender, ResolveEventArgs args)
    {
        var name = new AssemblyName(args.Name).Name;
        string[] folders;
        lock (Locker)
            folders = Folders.ToArray();

        foreach (var folder in folders)
        {
            var path = Path.Combine(folder, name + ".dll");
            if (File.Exists(path))
                return Assembly.LoadFrom(path);
        }

        return null;
    }
}
