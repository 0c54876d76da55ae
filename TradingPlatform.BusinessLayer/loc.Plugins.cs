using System.Collections.Concurrent;

namespace TradingPlatform.BusinessLayer;

public static partial class loc
{
    private static readonly ConcurrentDictionary<string, string> pluginLocations = new(StringComparer.OrdinalIgnoreCase);

    /// <summary>Records a plugin's folder name with the assembly it came from (where its localization files lie).</summary>
    public static void RegisterPlugin(string folderName, string assemblyLocation)
    {
        if (string.IsNullOrEmpty(folderName))
            return;

        pluginLocations[folderName] = assemblyLocation;
    }

}
