// Chart centre: the sound files' filter the alert settings' file pickers use.
namespace TradingPlatform.PresentationLayer.Plugins
{
    public static partial class FilesHelper
    {
        public const string DEFAULT_SOUND_EXTENSION_FILTER = "Sound files (*.wav)|*.wav";
    }
}
