namespace TradingPlatform.BusinessLayer;

/// <summary>
/// Marks a field or property of a script (indicator, strategy...) as one of its inputs: the core shows it as a setting
/// of that name and writes the edited value back. Variants are pairs of text and value for a choice.
/// </summary>
[AttributeUsage(AttributeTargets.Field | AttributeTargets.Property)]
public class InputParameterAttribute : Attribute
{
    public string Name { get; }
    public int SortIndex { get; }
    public double Minimum { get; }
    public double Maximum { get; }
    public double Increment { get; }
    public int DecimalPlaces { get; }
    public object[] Variants { get; }

    public InputParameterAttribute(string name = "", int sortIndex = 0, double minimum = int.MinValue, double maximum = int.MaxValue,
        double increment = 0.01, int decimalPlaces = 2, object[] variants = null)
    {
        this.Name = name;
        this.SortIndex = sortIndex;
        this.Minimum = minimum;
        this.Maximum = maximum;
        this.Increment = increment;
        this.DecimalPlaces = decimalPlaces;
        this.Variants = variants;
    }
}
