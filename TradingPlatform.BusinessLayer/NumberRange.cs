namespace TradingPlatform.BusinessLayer;

/// <summary>A range of numbers (from, to) that can be switched off.</summary>
public class NumberRange<T> : IEquatable<NumberRange<T>> where T : struct, IComparable<T>
{
    public T From { get; set; }
    public T To { get; set; }
    public bool Enabled { get; set; } = true;

    /// <summary>Whether the editor shows a check box that switches the range on and off.</summary>
    public bool WithCheckBox { get; set; }

    public NumberRange()
    { }

    public NumberRange(T from, T to, bool enabled = true)
    {
        this.From = from;
        this.To = to;
        this.Enabled = enabled;
    }

    public NumberRange(NumberRange<T> other)
    {
        if (other == null)
            return;
        this.From = other.From;
        this.To = other.To;
        this.Enabled = other.Enabled;
        this.WithCheckBox = other.WithCheckBox;
    }

    /// <summary>True where the range is off or holds the value.</summary>
    public bool Contains(T value) => !this.Enabled || (value.CompareTo(this.From) >= 0 && value.CompareTo(this.To) <= 0);

    public bool Equals(NumberRange<T> other) => other != null && other.From.Equals(this.From) && other.To.Equals(this.To) && other.Enabled == this.Enabled;
    public override bool Equals(object obj) => this.Equals(obj as NumberRange<T>);
    public override int GetHashCode() => HashCode.Combine(this.From, this.To, this.Enabled);
    public override string ToString() => $"{this.From} - {this.To}";
}
