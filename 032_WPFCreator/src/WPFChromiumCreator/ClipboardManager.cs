namespace WPFChromiumCreator;

using System.Windows;

using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

/// <summary>
/// wrap to avoid dependency on WPF
/// </summary>
internal class ClipboardManager : IClipboardManager
{
	/// <summary>
	/// Forwards straight to WPF Clipboard.SetText; it runs on an STA thread.
	/// </summary>
	public void SetTextToClipboard(string text)
		=> Clipboard.SetText(text);
}
