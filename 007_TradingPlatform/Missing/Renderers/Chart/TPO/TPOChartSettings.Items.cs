using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.TPO;

public partial class TPOChartSettings
{
    /// <summary>The initial balance's styles, by position: Area (0), Bar (1) (the settings' relation picks position 1).</summary>
    private List<SelectItem> GetInitialBalanceStyleItems() => new()
    {
        new SelectItem(Strings.Area, (int)TPOChartInitialBalanceStyle.Area),
        new SelectItem(Strings.Bar, (int)TPOChartInitialBalanceStyle.Bar),
    };

    /// <summary>The base periods the initial balance is measured in (the text is the period's name).</summary>
    private List<SelectItem> GetBasePeriodItems() => new()
    {
        new SelectItem(BasePeriod.Minute.ToString(), BasePeriod.Minute),
        new SelectItem(BasePeriod.Hour.ToString(), BasePeriod.Hour),
        new SelectItem(BasePeriod.Day.ToString(), BasePeriod.Day),
    };

    /// <summary>The content settings switched on or off: the colours are taken from the theme again.</summary>
    private void ThemeChanged() => this.OnThemeChanged();
}
