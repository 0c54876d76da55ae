using TradingPlatform.BusinessLayer.Utils.Sounds;
using TradingPlatform.PresentationLayer.Plugins.CustomActions.Expressions;
using TradingPlatform.PresentationLayer.Plugins.CustomActions.Expressions.Operands;

namespace TradingPlatform.PresentationLayer.Plugins.Abstractions.CustomActions.Models;

/// <summary>What an alert monitor is made from: its kind, its expression, its actions and what it does after firing.</summary>
public record AlertMonitorParameters
{
    public AlertMonitorType AlertMonitorType { get; set; }
    public IExpressionContainer ExpressionContainer { get; set; }
    public IList<ActionWrapper> Actions { get; set; } = new List<ActionWrapper>();
    public AlertMonitorAfterExecutionAction AfterExecutionAction { get; set; }
    public bool UseCustomDescription { get; set; }
    public string CustomDescription { get; set; }
    public bool NotShowNextTime { get; set; }
    public object Tag { get; set; }
    public Action<IAlertMonitor> Callback { get; set; }

    public AlertMonitorParameters()
    { }

    /// <summary>
    /// A price alert as monitor parameters: the symbol's price (of the price type) against the price, by the condition;
    /// a notification with the text and a sound, where they are on.
    /// </summary>
    public AlertMonitorParameters(PriceAlertMonitorParameters parameters)
    {
        this.AlertMonitorType = AlertMonitorType.Price;
        this.ExpressionContainer = new AlertMonitorExpressionContainer(new AlertMonitorBinaryExpression
        {
            LeftOperand = new SymbolOperand(parameters.Symbol, parameters.PriceType.ToString()),
            Condition = parameters.Condition,
            RightOperand = new CustomDoubleOperand(parameters.Price),
        });

        var actions = new List<ActionWrapper>();
        if (parameters.SendNotification)
        {
            var message = MessageCustomAction.DefaultSettings;
            if (message.GetItemByName(CustomAction.TEXT_SETTING_NAME) is { } text)
                text.Value = parameters.NotificationText;
            actions.Add(new ActionWrapper(message));
        }
        if (parameters.PlaySound)
        {
            var sound = SoundCustomAction.DefaultSettingsForAlert;
            if (sound.GetItemByName(CustomAction.SOUND_PATH_SETTING_NAME) is { } path)
                path.Value = parameters.SoundPath ?? Sound.DefaultAlert;
            actions.Add(new ActionWrapper(sound));
        }
        this.Actions = actions;
        this.AfterExecutionAction = parameters.AfterExecutionAction;
        this.UseCustomDescription = parameters.UseCustomDescription;
        this.CustomDescription = parameters.CustomDescription;
    }
}

/// <summary>A price alert: a symbol's price crossing (or compared with) a level, and what it does then.</summary>
public class PriceAlertMonitorParameters
{
    public Symbol Symbol { get; set; }
    public PriceType PriceType { get; set; }
    public ExpressionOperandCondition Condition { get; set; }
    public double Price { get; set; }
    public bool SendNotification { get; set; }
    public string NotificationText { get; set; }
    public bool PlaySound { get; set; }
    public string SoundPath { get; set; }
    public bool UseCustomDescription { get; set; }
    public string CustomDescription { get; set; }
    public AlertMonitorAfterExecutionAction AfterExecutionAction { get; set; }
}
