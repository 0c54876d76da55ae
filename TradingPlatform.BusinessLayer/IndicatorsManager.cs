using System.Reflection;

namespace TradingPlatform.BusinessLayer;

/// <summary>
/// The registry of the indicators: every indicator class of the program's parts (and the core's built-in ones), and
/// the creation of indicators from them. Classes that aren't public are listed under the "Hidden" folder.
/// </summary>
public sealed partial class IndicatorsManager
{
    private const string HIDDEN_FOLDER = "Hidden";

    private readonly object locker = new();
    private IndicatorInfo[] all = Array.Empty<IndicatorInfo>();

    public BuiltInIndicators BuiltIn { get; } = new();

    public IndicatorInfo[] All
    {
        get
        {
            lock (this.locker)
                return this.all;
        }
    }

    internal void Initialize()
    {
        var infos = new List<IndicatorInfo>();
        foreach (var type in PartsLoader.FindTypes<Indicator>())
        {
            if (type.GetConstructor(BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic, Type.EmptyTypes) == null)
                continue;

            var info = CreateInfo(type);
            if (info != null)
                infos.Add(info);
        }

        lock (this.locker)
            this.all = infos.ToArray();
    }

    /// <summary>A new indicator of the class the info names.</summary>
    public Indicator CreateIndicator(IndicatorInfo indicatorInfo)
    {
        if (indicatorInfo?.Type == null)
            return null;

        var indicator = (Indicator)Activator.CreateInstance(indicatorInfo.Type, nonPublic: true);
        indicator.Key = indicatorInfo.Key;
        return indicator;
    }

    private static IndicatorInfo CreateInfo(Type type)
    {
        string name = type.Name;
        string shortName = null;
        try
        {
            var sample = (Indicator)Activator.CreateInstance(type, nonPublic: true);
            name = sample.Name;
            shortName = sample.ShortName;
        }
        catch (Exception ex)
        {
            Core.Instance.Loggers.Log(ex, $"Indicator {type.FullName} can't be created");
            return null;
        }

        var info = new IndicatorInfo(type, name, shortName);
        if (!(type.IsPublic || type.IsNestedPublic))
            info.Key.FoldersHierarchy = new[] { HIDDEN_FOLDER };
        return info;
    }
}
