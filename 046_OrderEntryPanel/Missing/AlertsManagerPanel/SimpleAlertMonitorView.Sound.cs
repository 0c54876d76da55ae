using TradingPlatform.PresentationLayer.Plugins;

namespace AlertsManagerPanel.Views;

// The simple alert editor's sound-file button: the file is picked through the application's open-file
// command, as 007's sound action row does, and the chosen path shown on the button.
public partial class SimpleAlertMonitorView
{
    private void SoundPathButtonOnClick(object sender, EventArgs e)
    {
        Application.Instance.SendCommand(new ApplicationCommandOpenFile
        {
            Filter = "Sound files|*.mp3; *.wav; *.flac",
            callBack = this.ApplySoundPath,
            extensions = new List<string> { "flac", "mp3", "wav" }
        });
    }
}
