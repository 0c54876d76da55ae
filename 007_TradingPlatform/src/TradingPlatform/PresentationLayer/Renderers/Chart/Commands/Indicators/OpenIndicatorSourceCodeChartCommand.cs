/*
 * Opens an indicator's source code link through the shell. When the branding's custom repository
 * URL is non-empty, that URL first replaces the source-code placeholder in the link. Without a
 * custom URL the link is opened as stored, and the item is enabled only when the link is
 * non-empty.
 */
using System;
using System.Diagnostics;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Indicators;

public class OpenIndicatorSourceCodeChartCommand : IChartCommand
{
    private Indicator _indicator;

    public bool Visible => _indicator != null;

    public bool Enabled => !string.IsNullOrEmpty(_indicator?.SourceCodeLink);

    public string VisualName => Strings.SourceCodeCaption();

    public OpenIndicatorSourceCodeChartCommand(Indicator indicator)
    {
        _indicator = indicator;
    }

    public void Execute()
    {
        string text = _indicator.SourceCodeLink;
        if (!string.IsNullOrEmpty(Application.Instance.BrandingInformation.GitCustomURL))
        {
            text = text.Replace(Strings.SourceCodeUrlPlaceholder(), Application.Instance.BrandingInformation.GitCustomURL);
        }
        // The shell, not this process, decides how the link is opened, based on its scheme.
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
