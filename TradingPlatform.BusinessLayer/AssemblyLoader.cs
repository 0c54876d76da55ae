using System.Reflection;

namespace TradingPlatform.BusinessLayer;

/// <summary>A type found in a part's assembly, with the file it came from.</summary>
public sealed class TypeWrapper
{
    public Type Type { get; }
    public string Location { get; }

    public TypeWrapper(Type type, string location)
    {
        this.Type = type;
        this.Location = location;
    }

    public static explicit operator Type(TypeWrapper wrapper) => wrapper?.Type;

    public override string ToString() => this.Type?.FullName;
}

/// <summary>Finds the types of a kind in the assemblies of a folder (the parts: plugins, exporters, window factories).</summary>
public static partial class AssemblyLoader
{
    /// <summary>
    /// The non-abstract types assignable to the base type in the assemblies matching the pattern (*.dll where none) under the
    /// folder; where the path names a file (e.g. an assembly of the program), the matching assemblies of the program's folder.
    /// </summary>
    public static List<TypeWrapper> LoadTypes(string path, Type baseType, string searchPattern = null, SearchOption searchOption = SearchOption.TopDirectoryOnly, bool reserved1 = false, bool reserved2 = false)
    {
        var result = new List<TypeWrapper>();
        if (string.IsNullOrEmpty(path))
            return result;

        string folder = Directory.Exists(path) ? path : Core.PlatformPath;
        var files = new List<string>();
        if (Directory.Exists(folder))
            files.AddRange(Directory.GetFiles(folder, string.IsNullOrEmpty(searchPattern) ? "*.dll" : searchPattern, searchOption));
        if (!Directory.Exists(path) && File.Exists(Path.Combine(Core.PlatformPath, Path.GetFileName(path))))
            files.Add(Path.Combine(Core.PlatformPath, Path.GetFileName(path)));

        foreach (var file in files.Distinct(StringComparer.OrdinalIgnoreCase))
        {
            Assembly assembly;
            try
            {
                var name = AssemblyName.GetAssemblyName(file);
                assembly = AppDomain.CurrentDomain.GetAssemblies().FirstOrDefault(a => AssemblyName.ReferenceMatchesDefinition(a.GetName(), name))
                    ?? Assembly.LoadFrom(file);
            }
            catch (Exception)
            {
                continue;  // not a .NET assembly
            }

            Type[] types;
            try
            {
                types = assembly.GetTypes();
            }
            catch (ReflectionTypeLoadException ex)
            {
                types = ex.Types.Where(t => t != null).ToArray();
            }

            foreach (var type in types)
            {
                if (!type.IsAbstract && !type.IsInterface && baseType.IsAssignableFrom(type))
                    result.Add(new TypeWrapper(type, file));
            }
        }
        return result;
    }
}
