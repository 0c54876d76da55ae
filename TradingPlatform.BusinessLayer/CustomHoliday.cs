namespace TradingPlatform.BusinessLayer;

/// <summary>A day (a date in the template's time zone) on which an active holiday closes a sessions template's sessions.</summary>
public class CustomHoliday
{
    public bool IsActive { get; set; }
    public string Name { get; set; }
    public DateTime Date { get; set; }

    public override string ToString() => $"{this.Name} {this.Date:d}";
}
