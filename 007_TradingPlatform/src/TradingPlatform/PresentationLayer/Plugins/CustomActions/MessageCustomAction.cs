namespace TradingPlatform.PresentationLayer.Plugins.CustomActions;

/// <summary>
/// Message action allows you to send custom messages on a specific trigger event (e.g. on an alert trigger)
/// </summary>
/// <remarks>
/// This action can be added to an <see cref="TradingPlatform.BusinessLayer.Utils.Alert"/> which lets you customize the alert action as needed
/// </remarks>
public class MessageCustomAction : CustomAction
{
    /// <summary>
    /// The text starts from a shared resource string rather than null, and Settings and Clone copy
    /// it as it is.
    /// </summary>
    private string text = g.qf.냐();

    /// <summary>
    /// Initialize an instance of <see cref="MessageCustomAction"/>
    /// </summary>
    /// <param name="context">Information about the current Action's context</param>
    public MessageCustomAction(ICustomActionContext context)
        : base(context)
    { }

    /// <summary>
    /// Copy constructor used by Clone. It copies Text so the clone sends the same message without
    /// sharing later edits to the source.
    /// </summary>
    private MessageCustomAction(MessageCustomAction action)
        : base(action) => Text = action.Text;

    [DisplayName("Text")]
    [Category("Parameters")]
    public string Text
    {
        get => this.text;
        set => this.text = value;
    }

    #region Action

    /// <inheritdoc/>
    public override CustomActionType Type => CustomActionType.Message;

    /// <inheritdoc/>
    public override void Execute(object obj)
    {
        // Any failure while reading the symbol or raising the alert is only logged, so a broken
        // action does not propagate into the event that fired it.
        try
        {
            // Empty strings, not null, are passed on when the event has no current symbol, so the
            // alert still shows without instrument details.
            string symbolName = string.Empty;
            string connectionName = string.Empty;

            // instrument from current context
            if (obj is ICurrentSymbol symbolEvents
                && symbolEvents.CurrentSymbol != null)
            {
                symbolName = symbolEvents.CurrentSymbol.Name;
                connectionName = symbolEvents.CurrentSymbol.Connection.Name;
            }

            // A local copy is used so the stored Text stays unchanged when the alert description
            // is substituted.
            string text = this.Text;
            // if action text is not specified, than try to retreive description from the Alert text
            if (string.IsNullOrEmpty(text))
            {
                // Only an IAlertMonitor supplies a fallback. For any other event an empty Text
                // stays empty and is logged and shown that way.
                if (obj is IAlertMonitor alert)
                {
                    text = alert.Description;
                }
            }

            // output in Mitano Log panel
            Core.Instance.Loggers.Log(text, LoggingLevel.System);

            // output in Mitano Alerts panel
            this.ShowTextAlert(Context.Name, text, symbolName, connectionName);
        }
        catch (Exception exception)
        {
            Core.Instance.Loggers.Log(exception);
        }
    }

    #endregion Action

    #region Actual action code
    /// <summary>
    /// Performs action alert in the channel it belongs to
    /// </summary>
    /// <param name="alertname">Alert name</param>
    /// <param name="alertText">Alert text</param>
    /// <param name="symbolName">Symbol name</param>
    /// <param name="connectionName">Data Feed connection name</param>
    protected virtual void ShowTextAlert(string alertname, string alertText, string symbolName, string connectionName)
    {
        // AutoOpenAlertsLog is false so firing the action does not open the alerts log by itself.
        var alert = new Alert
        {
            Name = alertname,
            Text = alertText,
            SymbolName = symbolName,
            ConnectionName = connectionName,
            AutoOpenAlertsLog = false,
        };

        // The same text is raised twice, once as an alert entry and once as a deal ticket.
        Core.Instance.Alert(alert);

        Core.Instance.PushDealTicket(alertname, alertText, DealTicketType.Alert); ;
    }

    #endregion Actual action code


    #region Helpers

    public override object Clone() => new MessageCustomAction(this);

    #endregion Helpers


    #region Settings

    [Browsable(false)]
    public override IList<SettingItem> Settings
    {
        get
        {
            var settings = base.Settings;
            // The setter and DefaultSettings use the same key, so changing it in one place stops
            // saved actions from loading their text.
            settings.Add(new SettingItemString(g.qf.냔(), this.text));

            return settings;
        }

        set
        {
            // Base settings are applied first so inherited values are restored before this
            // action's own text.
            base.Settings = value;

            SettingsHolder holder = new SettingsHolder(value);
            this.text = holder[g.qf.냔()].Value.ToString();
        }
    }

    /// <summary>
    /// Returns collection of default settings
    /// </summary>
    public static IList<SettingItem> DefaultSettings
    {
        get
        {
            var settings = CustomAction.DefaultSettings;
            // The integer under this shared key differs for each action type: 1 here, 2 for sound,
            // 10 for Telegram, 25 for webhook, and 11, 12 and 14 for the cancel actions.
            settings.Add(new SettingItemInteger(g.qf.냣낢(), 1));
            settings.Add(new SettingItemString(g.qf.냔(), string.Empty));

            return settings;
        }
    }

    #endregion Settings

}
