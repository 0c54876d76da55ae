namespace TradingPlatform.PresentationLayer.Plugins.CustomActions;

/// <summary>
/// Messenger Message action allows you to send custom messages to a messenger on a specific trigger event (e.g. on an alert trigger)
/// </summary>
/// <remarks>
/// This action can be added to an <see cref="TradingPlatform.BusinessLayer.Utils.Alert"/> 
/// which lets you customize the alert action as needed
/// </remarks>
public abstract class MessengerMessageCustomAction : MessageCustomAction
{
    /// <summary>
    /// Initialize an instance of <see cref="MessengerMessageCustomAction"/>
    /// </summary>
    /// <param name="context">Information about the current Action's context</param>
    public MessengerMessageCustomAction(ICustomActionContext context)
        : base(context)
    { }

    /// <summary>
    /// Name of the messenger we want to send alert to
    /// </summary>
    protected abstract string MessengerName { get; }

    /// <inheritdoc/>
    protected override void ShowTextAlert(string alertName, string alertText, string symbolName, string connectionName)
    {
        // The lookup is by name, and a null result means no messenger with that name is
        // registered.
        IMessenger messenger = Core.Instance.Messengers[this.MessengerName];

        // check if messenger is registered
        if (messenger == null)
        {
            Core.Instance.Loggers.Log(g.qf.냄냓() + this.MessengerName + g.qf.냄냷(), LoggingLevel.System);

            // When the messenger is unavailable the message falls back to a plain alert named
            // after the messenger, so it is still shown.
            base.ShowTextAlert(this.MessengerName, alertText, symbolName, connectionName);
            return;
        }

        // The message is sent with CancellationToken.None, so nothing here can cancel the send
        // once started.
        messenger.SendMessage(new MessengerMessage
        {
            Title = g.qf.냄냌(),
            Text = alertText,
        }, CancellationToken.None);
    }
}
