using System.Reflection;
using System.Runtime.Loader;

namespace TradingPlatform.BusinessLayer;

/// <summary>
/// Loads the part assemblies that lie in the program's folder and finds their types. Reading a type runs none of its
/// code (no static constructor), so finding vendors, strategies or indicators starts none of them.
/// </summary>
internal static class PartsLoader
{
    private static readonly string[] skippedPrefixes = { "System.", "Microsoft.", "mscorlib", "netstandard", "xunit", "testhost", "Newtonsoft.", "protobuf-net", "OpenTelemetry", "CommandLine", "Refit", "Google.", "runtime." };

    private static readonly object locker = new();
    private static bool loaded;

    public static void LoadParts()
    {
        lock (locker)
        {
            if (loaded)
                return;
            loaded = true;

            var loadedNames = new HashSet<string>(AppDomain.CurrentDomain.GetAssemblies().Select(a => a.GetName().Name), StringComparer.OrdinalIgnoreCase);
            foreach (var path in Directory.EnumerateFiles(AppContext.BaseDirectory, "*.dll"))
            {
                string name = Path.GetFileNameWithoutExtension(path);
                if (loadedNames.Contains(name) || skippedPrefixes.Any(p => name.StartsWith(p, StringComparison.OrdinalIgnoreCase)))
                    continue;

                try
                {
                    AssemblyLoadContext.Default.LoadFromAssemblyPath(path);
                    loadedNames.Add(name);
                }
                catch (Exception)
                {
                    // not a managed assembly, or one this runtime can't load: not a part
                }
            }
        }
    }

    /// <summary>Concrete types of the loaded assemblies that derive from T.</summary>
    public static IEnumerable<Type> FindTypes<T>()
    {
        foreach (var assembly in AppDomain.CurrentDomain.GetAssemblies())
        {
            if (assembly.IsDynamic)
                continue;

            Type[] types;
            try
            {
                types = assembly.GetTypes();
            }
            catch (ReflectionTypeLoadException ex)
            {
                types = ex.Types.Where(t => t != null).ToArray();
            }
            catch (Exception)
            {
                continue;
            }

            foreach (var type in types)
            {
                bool matches;
                try
                {
                    matches = type.IsClass && !type.IsAbstract && !type.ContainsGenericParameters && typeof(T).IsAssignableFrom(type);
                }
                catch (Exception)
                {
                    matches = false;
                }

                if (matches)
                    yield return type;
            }
        }
    }
}
