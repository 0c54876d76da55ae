using System.Drawing;

namespace TradingPlatform.BusinessLayer;

public partial class SettingItemColor
{
    /// <summary>The colour the setting holds (the heat map reads its colour settings so).</summary>
    public static implicit operator Color(SettingItemColor item) => item?.Value is Color color ? color : Color.Empty;
}
