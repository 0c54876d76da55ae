namespace TradingPlatform.BusinessLayer.Utils.Sounds;

/// <summary>One of the program's sounds as the user set it: on/off and the file it plays.</summary>
public class SoundItem
{
    /// <summary>The sound's name (one of <see cref="Sound"/>).</summary>
    public string Name { get; }

    public bool Enabled { get; set; } = true;

    /// <summary>The file played: rooted, or relative to the sounds folder.</summary>
    public string CurrentPath { get; set; }

    public SoundItem(string name)
    {
        this.Name = name;
        this.CurrentPath = Sound.Defaults.TryGetValue(name, out var path) ? path : name;
    }
}
