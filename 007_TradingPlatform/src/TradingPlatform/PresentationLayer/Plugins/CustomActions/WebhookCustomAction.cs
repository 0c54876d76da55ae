/*
 * Posts a configurable message to a URL when a trigger fires for an object that exposes a non-null
 * current symbol. Execute hands the symbol to SendWebhook, which expands {word} tokens through
 * ReplaceVariables and posts the text synchronously as JSON or plain text. The Settings getter and
 * setter carry url, dataType and message to and from setting items, and the cloning constructor
 * copies the same three fields. Those fields are filled only by the Settings setter or by cloning,
 * so settings must be applied before Execute sends anything useful.
 */
using System.Net.Http;
using System.Text;
using System.Text.RegularExpressions;

namespace TradingPlatform.PresentationLayer.Plugins.CustomActions;

/// <summary>
/// Webhook action allows you to send custom data (JSON or Text) on a webhook on a specific trigger event (e.g. on an alert trigger)
/// </summary>
/// <remarks>
/// This action can be added to an <see cref="TradingPlatform.BusinessLayer.Utils.Alert"/> 
/// which lets you customize the alert action as needed
/// </remarks>
public class WebhookCustomAction : CustomAction
{
    /// <summary>
    /// Until the Settings setter runs, url and message stay null and dataType is JSON, the first
    /// enum member.
    /// </summary>
    private string url;
    private DataType dataType;
    private string message;
    /// <summary>
    /// Enum for Webhook DataType setting
    /// </summary>
    /// <remarks>
    /// Used to get access to settings initialized with the <see cref="Enum"/>
    /// </remarks>
    public enum DataType { JSON, Text }
    private const string UrlSettingName = "URL",
                            DataTypeSettingName = "DataType",
                            MessageSettingName = "Message";
    private const string MessageDescription = "You can use a custom text and automatically-replaced variables in it, like: {ask}, {bid} etc. You can find a full list of available variables using the help link";
    private const string HelpLinkUrl = "https://help.example/general-settings/alerts#webhook-variables-in-alerts";
    private const string HelpLinkText = "Help center";
    private const string VariablePattern = "\\{(\\w+)\\}";

    /// <inheritdoc/>
    public override CustomActionType Type => CustomActionType.Webhook;

    /// <summary>
    /// Initialize an instance of <see cref="WebhookCustomAction"/>
    /// </summary>
    /// <param name="context">Information about the current Action's context</param>
    public WebhookCustomAction(ICustomActionContext context)
        : base(context)
    { }

    #region Action
    /// <inheritdoc/>
    public override void Execute(object obj)
    {
        try
        {
            // If obj has no current symbol, nothing is logged or sent.
            if (obj is ICurrentSymbol symbolEvents
                && symbolEvents.CurrentSymbol != null)
            {
                Core.Instance.Loggers.Log(Context.Name, LoggingLevel.System);
                this.SendWebhook(symbolEvents.CurrentSymbol);
            }
        }
        catch (Exception exception)
        {
            // Failures from variable expansion or request building end here and are logged, not
            // rethrown, so the caller's trigger flow carries on.
            Core.Instance.Loggers.Log(exception);
        }
    }
    #endregion Action

    #region Settings

    [Browsable(false)]
    public override IList<SettingItem> Settings
    {
        get
        {
            var settings = base.Settings;
            foreach (SettingItem setting in settings)
            {
                // Base items are switched to Simple visibility on the list returned by the base
                // getter before this action's own items are appended.
                setting.VisibilityMode = VisibilityMode.Simple;
            }

            settings.Add(new SettingItemString(g.qf.넄냀(), this.url) { Text = g.qf.넄냀() });
            // The selector offers JSON and Text, and the stored value is the DataType enum inside
            // the chosen SelectItem.
            settings.Add(new SettingItemSelectorLocalized(g.qf.낭낻(), this.dataType, new List<SelectItem>() { new SelectItem(g.qf.냔(), DataType.JSON), new SelectItem(g.qf.넄냟(), DataType.Text) }) { Text = g.qf.낭냐() });
            settings.Add(new SettingItemBigTextArea(g.qf.넄낗(), this.message) { Text = g.qf.넄낗(), Description = g.qf.넄넑(), HelpLink = g.qf.넄낵(), HelpLinkTitle = g.qf.넄났() });

            return settings;
        }

        set
        {
            // Base settings are restored first so the shared items are applied before this action
            // reads its own three entries.
            base.Settings = value;

            SettingsHolder holder = new SettingsHolder(value);
            this.url = holder[g.qf.넄냀()]?.Value?.ToString();
            // The selector's Value is a SelectItem whose own Value boxes the DataType, so it is
            // unwrapped twice before the cast.
            this.dataType = (DataType)((SelectItem)holder[g.qf.낭낻()]?.Value)?.Value;
            this.message = holder[g.qf.넄낗()]?.Value?.ToString();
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
            foreach (SettingItem setting in settings)
            {
                setting.VisibilityMode = VisibilityMode.Simple;
            }

            // This item is added after the loop, so it sets Simple visibility itself to match the
            // base items.
            settings.Add(new SettingItemInteger(g.qf.냣낢(), 25) { VisibilityMode = VisibilityMode.Simple });

            settings.Add(new SettingItemString(g.qf.넄냀(), string.Empty));
            settings.Add(new SettingItemSelectorLocalized(g.qf.낭낻(), DataType.JSON, new List<SelectItem>() { new SelectItem(g.qf.냔(), DataType.JSON), new SelectItem(g.qf.넄냟(), DataType.Text) }));
            settings.Add(new SettingItemBigTextArea(g.qf.넄낗(), string.Empty)
            {
                Description = g.qf.넄넑(),
                HelpLink = g.qf.넄낵(),
                HelpLinkTitle = g.qf.넄났()
            });
            return settings;
        }
    }
    #endregion Settings


    #region Action code
    private void SendWebhook(Symbol symbol)
    {
        // Execute only calls this with a non-null symbol, so in that path the message is always
        // expanded.
        string data = symbol != null ? ReplaceVariables(this.message, symbol) : this.message;
        // A client is created per send and disposed when the method returns through the using
        // declaration.
        using var httpClient = new HttpClient();
        // Only Text selects the first content type; any other value, JSON included, gets the
        // second.
        string contentType = this.dataType == DataType.Text ? g.qf.넄낲() : g.qf.넄낡();

        var content = new StringContent(data, Encoding.UTF8, contentType);

        try
        {
            var request = new HttpRequestMessage(HttpMethod.Post, this.url);
            request.Content = content;

            // Send is synchronous and blocks the triggering thread until the response arrives.
            var response = httpClient.Send(request);

            // An unsuccessful status does not throw; it is logged at Error level with the context
            // name, status code and reason phrase.
            if (!response.IsSuccessStatusCode)
            {
                Core.Instance.Loggers.Log($"{g.qf.넄낕()}{Context.Name}{g.qf.넄낢()}{response.StatusCode}{g.qf.낭냔()}{response.ReasonPhrase}",
                    LoggingLevel.Error);
            }
        }
        catch (Exception e)
        {
            // Transport errors are logged with only the exception message, and nothing is
            // rethrown.
            Core.Instance.Loggers.Log(g.qf.넄낕() + Context.Name + g.qf.넄낢() + e.Message,
                LoggingLevel.Error);
        }
    }

    private string ReplaceVariables(string text, Symbol symbol)
    {
        // The keys are the variables' descriptions, and each maps to the live symbol value at send
        // time. Exchange and underlier fall back to an empty string when missing.
        var symbolVariables = new Dictionary<string, object>
        {
            { Variable.Ask.GetDescription(), symbol.Ask },
            { Variable.Bid.GetDescription(), symbol.Bid },
            { Variable.AskSize.GetDescription(), symbol.AskSize },
            { Variable.BidSize.GetDescription(), symbol.BidSize },
            { Variable.Name.GetDescription(), symbol.Name },
            { Variable.Description.GetDescription(), symbol.Description },
            { Variable.SymbolType.GetDescription(), symbol.SymbolType },
            { Variable.ExpirationDate.GetDescription(), symbol.ExpirationDate },
            { Variable.StrikePrice.GetDescription(), symbol.StrikePrice },
            { Variable.Exchange.GetDescription(), symbol.Exchange?.ExchangeName ?? string.Empty },
            { Variable.LastPrice.GetDescription(), symbol.Last },
            { Variable.LastSize.GetDescription(), symbol.LastSize },
            { Variable.LastDateTime.GetDescription(), symbol.LastDateTime },
            { Variable.Open.GetDescription(), symbol.Open },
            { Variable.High.GetDescription(), symbol.High },
            { Variable.Low.GetDescription(), symbol.Low },
            { Variable.Volume.GetDescription(), symbol.Volume },
            { Variable.PrevClose.GetDescription(), symbol.PrevClose },
            { Variable.PrevSettlement.GetDescription(), symbol.PrevSettlement },
            { Variable.OpenInterest.GetDescription(), symbol.OpenInterest },
            { Variable.Mark.GetDescription(), symbol.Mark },
            { Variable.MarkSize.GetDescription(), symbol.MarkSize },
            { Variable.VWAP.GetDescription(), symbol.AverageTradedPrice },
            { Variable.Change.GetDescription(), symbol.Change },
            { Variable.ChangePercentage.GetDescription(), symbol.ChangePercentage },
            { Variable.ConnectionName.GetDescription(), symbol.Connection.Name },
            { Variable.FundingRate.GetDescription(), symbol.FundingRate },
            { Variable.UnderlierName.GetDescription(), symbol.Underlier?.Name ?? string.Empty },
            { Variable.QuoteAssetVolume.GetDescription(), symbol.QuoteAssetVolume },
        };

        // Each match is looked up by its first capture group. For example, with text "Ask {Ask}
        // {foo}", the token Ask becomes "ask", and if a key "ask" exists it is replaced by
        // symbol.Ask.ToString(). {foo} has no key, so it stays unchanged, and a key whose value is
        // null becomes an empty string.
        return Regex.Replace(text, g.qf.넄낶(), match =>
        {
            // Lowercasing makes tokens case-insensitive on the text side, but the dictionary
            // lookup is exact, so only lowercase keys can ever match.
            string keyMatch = match.Groups[1].Value.ToLower();
            return symbolVariables.ContainsKey(keyMatch)
                ? symbolVariables[keyMatch]?.ToString() ?? string.Empty
                : match.Value;
        });
    }
    #endregion Action code

    // Private constructor for cloning.
    private WebhookCustomAction(WebhookCustomAction action)
        : base(action)
    {
        // The clone copies all three fields so it posts the same message, in the same format, to
        // the same URL.
        this.url = action.url;
        this.dataType = action.dataType;
        this.message = action.message;
    }

    /// <inheritdoc/>
    public override object Clone() => new WebhookCustomAction(this);
}
