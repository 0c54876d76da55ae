using TradingPlatform.BusinessLayer.Serialization;

namespace TradingPlatform.BusinessLayer;

public sealed partial class StrategiesManager
{
    private readonly List<(Strategy Strategy, IList<SettingItem> Settings)> pendingSettings = new();

    /// <summary>The file the created strategies are kept in between runs.</summary>
    private string StrategiesFilePath => Path.Combine(Core.Instance.ApplicationDataFolder, "strategies.xml");

    /// <summary>
    /// Lists the strategies of the parts anew and creates again the strategies saved by <see cref="SaveStrategies"/>
    /// (a saved strategy whose class is no longer found is skipped); their saved settings are put on them by
    /// <see cref="OnSettingsLoaded"/>, once the program's settings are loaded.
    /// </summary>
    public void LoadStrategies()
    {
        this.Initialize();
        if (!File.Exists(this.StrategiesFilePath))
            return;

        List<IXElementSerialization> saved;
        try
        {
            saved = Serializer.DeserializeXML(this.StrategiesFilePath);
        }
        catch (Exception ex)
        {
            Core.Instance.Loggers.Log(ex, "Saved strategies can't be read");
            return;
        }

        foreach (var group in saved.OfType<SettingItemGroup>())
        {
            var info = this.All.FirstOrDefault(i => i.Type?.FullName == group.Name);
            if (info == null)
                continue;

            var strategy = this.CreateStrategy(info);
            if (strategy != null)
            {
                lock (this.locker)
                    this.pendingSettings.Add((strategy, group.Value as IList<SettingItem>));
            }
        }
    }

    /// <summary>Puts their saved settings on the strategies <see cref="LoadStrategies"/> created.</summary>
    public void OnSettingsLoaded()
    {
        (Strategy Strategy, IList<SettingItem> Settings)[] pending;
        lock (this.locker)
        {
            pending = this.pendingSettings.ToArray();
            this.pendingSettings.Clear();
        }

        foreach (var (strategy, settings) in pending)
        {
            try
            {
                strategy.Settings = settings;
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }
        this.RestoreRunStates(pending);
    }

    /// <summary>Saves the created strategies (class and settings) for the next run.</summary>
    public void SaveStrategies()
    {
        var groups = this.Created
            .Where(s => s != null)
            .Select(s => (IXElementSerialization)new SettingItemGroup(s.GetType().FullName, s.Settings))
            .ToList();
        this.AddRunStates(groups);
        Serializer.SerializeXML(this.StrategiesFilePath, groups);
    }
}
