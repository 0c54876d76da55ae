namespace TradingPlatform.PresentationLayer.Plugins.CustomActions;

/// <summary>
/// Telegram message action allows you to send custom messages to Telegram on a specific trigger event (e.g. on an alert trigger)
/// </summary>
/// <remarks>
/// This action can be added to an <see cref="TradingPlatform.BusinessLayer.Utils.Alert"/> 
/// which lets you customize the alert action as needed
/// </remarks>
public class TelegramMessageCustomAction : MessengerMessageCustomAction
{
    /// <inheritdoc/>
    public override CustomActionType Type => CustomActionType.TelegramMessage;

    /// <inheritdoc/>
    protected override string MessengerName => KnownMessengers.Telegram;

    /// <summary>
    /// Initialize an instance of <see cref="TelegramMessageCustomAction"/>
    /// </summary>
    /// <param name="context">Information about the current Action's context</param>
    public TelegramMessageCustomAction(ICustomActionContext context)
        : base(context)
    { }

    #region Settings

    /// <summary>
    /// Returns collection of default settings
    /// </summary>
    public static IList<SettingItem> DefaultSettings
    {
        // The text starts empty, so a fired alert falls back to its description as in the base
        // message action.
        get
        {
            var settings = CustomAction.DefaultSettings;
            // 10 is the type value for Telegram actions, distinct from the plain message action's
            // 1.
            settings.Add(new SettingItemInteger(g.qf.냣낢(), 10));
            settings.Add(new SettingItemString(g.qf.냔(), string.Empty));

            return settings;
        }
    }
    #endregion Settings
}
