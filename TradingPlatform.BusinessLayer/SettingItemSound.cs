using TradingPlatform.BusinessLayer.Utils.Sounds;

namespace TradingPlatform.BusinessLayer;

/// <summary>The sounds setting: the sounds by name (its value) and the switch for all sounds.</summary>
public class SettingItemSound : SettingItem
{
    public bool EnableSounds { get; set; }

    public SettingItemSound()
    { }

    public SettingItemSound(string name, Dictionary<string, SoundItem> soundItems, bool enableSounds, int sortIndex = 0)
        : base(name, sortIndex)
    {
        this.Value = soundItems;
        this.EnableSounds = enableSounds;
    }
}
