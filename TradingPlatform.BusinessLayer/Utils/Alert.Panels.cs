namespace TradingPlatform.BusinessLayer.Utils;

/// <summary>The names the alerts log reads the alert's confirmation and time under.</summary>
public partial class Alert
{
    public Action ActionOnConfirm { get => this.Confirmation; set => this.Confirmation = value; }

    /// <summary>When the alert was raised (UTC).</summary>
    public DateTime CreatedAt => this.DateTime;
}
