namespace TradingPlatform.PresentationLayer.Plugins;

/// <summary>The P/L alert editor's side of an alert (written from AlertsControlPnlViewController and its list editor).</summary>
public partial class PnlAlertItem
{
    /// <summary>The alert's identity: a copy (the list editor stores copies of its rows' alerts) is the same alert.</summary>
    public string Id { get; private set; } = System.Guid.NewGuid().ToString();

    /// <summary>The step of the target value (the symbol's quoting currency's minimum change).</summary>
    public double Increment { get; set; } = 0.01;

    /// <summary>The target value's decimal places (the quoting currency's precision).</summary>
    public int Precision { get; set; } = 2;

    public PnlAlertItem()
    {
    }

    public PnlAlertItem(PnlAlertItem other)
    {
        Id = other.Id;
        Symbol = other.Symbol;
        IsChecked = other.IsChecked;
        TargetValue = other.TargetValue;
        Increment = other.Increment;
        Precision = other.Precision;
    }

    public override bool Equals(object obj) => obj is PnlAlertItem other && other.Id == Id;

    public override int GetHashCode() => Id.GetHashCode();
}
