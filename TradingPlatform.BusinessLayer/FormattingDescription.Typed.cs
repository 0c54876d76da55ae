namespace TradingPlatform.BusinessLayer;

/// <summary>
/// A report cell's value of type T, shown by the subclass's FormatValue. A value of another type, or one the
/// subclass finds invalid, is shown plainly.
/// </summary>
public abstract class FormattingDescription<T> : FormattingDescription
{
    protected FormattingDescription(T value)
    {
        this.Value = value;
    }

    public T Value { get; }

    /// <summary>The connection whose report holds the value (set by the connection that builds the report).</summary>
    public string ConnectionId { get; set; }

    protected virtual bool IsValueValid(T value) => value != null;

    protected abstract string FormatValue(T value);

    public override string Format(object value)
    {
        var typed = value is T t ? t : this.Value;
        return this.IsValueValid(typed) ? this.FormatValue(typed) : Convert.ToString(typed, System.Globalization.CultureInfo.InvariantCulture) ?? string.Empty;
    }

    public override string ToString() => this.Format(this.Value);
}
