namespace TradingPlatform.PresentationLayer.Plugins.CustomActions;

/// <summary>
/// CustomActions = plugins which can be called by custom events in Mitano
/// </summary>
public class SoundCustomAction : CustomAction
{
    /// <summary>
    /// The path starts from a shared resource string, and Settings and Clone copy it as it is.
    /// </summary>
    private string soundPath = g.qf.냐();

    /// <summary>
    /// Initialize an instance of <see cref="SoundCustomAction"/>
    /// </summary>
    /// <param name="context">Information about the current Action's context</param>
    public SoundCustomAction(ICustomActionContext context)
        : base(context)
    { }

    /// <summary>
    /// Copy constructor used by Clone, which carries only the sound path beyond the base state.
    /// </summary>
    private SoundCustomAction(SoundCustomAction action)
        : base(action) => SoundPath = action.SoundPath;

    /// <summary>
    /// The path and a name of the sound file. If no path is specified "Sounds" directory of Mitano will be used.
    /// </summary>
    public string SoundPath
    {
        get => this.soundPath;
        set => this.soundPath = value;
    }

    #region Action

    /// <inheritdoc/>
    public override CustomActionType Type => CustomActionType.Sound;

    /// <inheritdoc/>
    public override void Execute(object obj)
    {
        // Exceptions are swallowed without logging, so a missing or unplayable sound never
        // interrupts the triggering event.
        try
        {
            var command = new ApplicationCommandPlaySound();
            // A value that looks like a file path is played from disk. Anything else is treated as
            // the name of a built-in sound.
            if (this.SoundPath.IsFilePath())
                command.SoundPath = this.SoundPath;
            else
                command.SoundName = this.SoundPath;

            // this is built-in Mitano command
            Application.Instance.SendCommand(command);
        }
        catch
        {
        }
    }

    #endregion Action

    #region Helpers

    public override object Clone() => new SoundCustomAction(this);
    #endregion Helpers

    #region Settings

    [Browsable(false)]
    public override IList<SettingItem> Settings
    {
        get
        {
            var settings = base.Settings;
            // The setter reads back the same key, so the two must stay in step for saved actions
            // to restore their sound.
            settings.Add(new SettingItemString(g.qf.낰낚(), this.soundPath));
            return settings;
        }

        set
        {
            base.Settings = value;

            SettingsHolder holder = new SettingsHolder(value);
            this.soundPath = holder[g.qf.낰낚()].Value.ToString();
        }
    }

    /// <summary>
    /// Returns instance of IList<SettingItem> with default settings for the <see cref="SoundCustomAction"/>
    /// </summary>
    public static IList<SettingItem> DefaultSettings
    {
        get
        {
            IList<SettingItem> settings = CustomAction.DefaultSettings;
            // The default here is a file path, so Execute plays it from disk.
            settings.Add(new SettingItemInteger(g.qf.냣낢(), 2));
            settings.Add(new SettingItemString(g.qf.낰낚(), FilesHelper.PathDefaultAlertSound));
            return settings;
        }
    }

    /// <summary>
    /// Returns instance of IList<SettingItem> with default settings for the <see cref="SoundCustomAction"/>
    /// </summary>
    public static IList<SettingItem> DefaultSettingsForAlert
    {
        get
        {
            // This differs from DefaultSettings only in the sound value, which is the default
            // alert sound rather than a file path.
            IList<SettingItem> settings = CustomAction.DefaultSettings;
            settings.Add(new SettingItemInteger(g.qf.냣낢(), 2));
            settings.Add(new SettingItemString(g.qf.낰낚(), TradingPlatform.BusinessLayer.Utils.Sounds.Sound.DefaultAlert));
            return settings;
        }
    }
    #endregion Settings
}
