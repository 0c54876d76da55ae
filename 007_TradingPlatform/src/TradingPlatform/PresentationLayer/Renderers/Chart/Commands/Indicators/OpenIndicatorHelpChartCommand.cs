/*
 * Opens an indicator's help link through the operating system shell. When the application branding
 * supplies a non-empty custom help URL, the help placeholder inside the link is first replaced
 * with it. The item is enabled only when the indicator has a non-empty help link.
 */
using System;
using System.Diagnostics;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Indicators;

public class OpenIndicatorHelpChartCommand : IChartCommand
{
    private Indicator _indicator;

    public bool Visible => _indicator != null;

    public bool Enabled => !string.IsNullOrEmpty(_indicator?.HelpLink);

    public string VisualName => Strings.HelpCaption();

    public OpenIndicatorHelpChartCommand(Indicator indicator)
    {
        _indicator = indicator;
    }

    public void Execute()
    {
        string text = _indicator.HelpLink;
        if (!string.IsNullOrEmpty(Application.Instance.BrandingInformation.HelpCustomURL))
        {
            text = text.Replace(Strings.HelpUrlPlaceholder(), Application.Instance.BrandingInformation.HelpCustomURL);
        }
        // With UseShellExecute set to true, Process.Start hands the link to the shell, which opens
        // it with the default handler instead of treating it as an executable.
        Process.Start(new ProcessStartInfo
        {
            FileName = text,
            UseShellExecute = true
        });
    }

    public void Dispose()
    {
        _indicator = null;
    }
}
