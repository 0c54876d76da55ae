using System.Drawing;

namespace TradingPlatform.BusinessLayer;

/// <summary>One line of an indicator: how it is drawn and its value at every bar (oldest first).</summary>
public class LineSeries
{
    private readonly List<double> values = new();

    public string Name { get; set; }
    public Color Color { get; set; }
    public int Width { get; set; }
    public LineStyle Style { get; set; }
    public bool Visible { get; set; } = true;

    public int Count
    {
        get
        {
            lock (this.values)
                return this.values.Count;
        }
    }

    public LineSeries(string name, Color color, int width, LineStyle style)
    {
        this.Name = name;
        this.Color = color;
        this.Width = width;
        this.Style = style;
    }

    /// <summary>The value at a bar counted from the oldest; NaN where nothing was set.</summary>
    public double this[int index]
    {
        get
        {
            lock (this.values)
                return index >= 0 && index < this.values.Count ? this.values[index] : double.NaN;
        }
        internal set
        {
            lock (this.values)
            {
                if (index >= 0 && index < this.values.Count)
                    this.values[index] = value;
            }
        }
    }

    internal void Resize(int count)
    {
        lock (this.values)
        {
            while (this.values.Count < count)
                this.values.Add(double.NaN);
            if (this.values.Count > count)
                this.values.RemoveRange(count, this.values.Count - count);
        }
    }

    public override string ToString() => this.Name;
}
