namespace TradingPlatform.PresentationLayer.Plugins.Loadable_entities;

/// <summary>
/// A file (e.g. the scalper's comments) kept in one place (a local file, FTP, GitHub, a web address) and loaded and
/// saved through it; its settings say where.
/// </summary>
internal abstract class RemoteFileEntity : ICustomizable
{
    public abstract LoadableType Type { get; }

    public abstract IList<SettingItem> Settings { get; set; }

    /// <summary>The settings that say where the file is, for a settings screen (under a relation, from a sort index).</summary>
    public abstract IList<SettingItem> GetFileSettings(SettingItemRelation relation, int index);

    /// <summary>Whether the settings say enough to reach the file.</summary>
    public abstract bool IsValid();

    /// <summary>Loads the file's bytes; false and a message where it can't.</summary>
    public bool Load(SourceType type, out byte[] result, out string message) => this.TryLoad(type, out result, out message);

    /// <summary>Saves the bytes as the file; false and a message where it can't.</summary>
    public bool Store(byte[] value, SourceType type, out string message) => this.Save(value, type, out message);

    protected abstract bool TryLoad(SourceType type, out byte[] result, out string message);

    protected abstract bool Save(byte[] value, SourceType type, out string message);
}
