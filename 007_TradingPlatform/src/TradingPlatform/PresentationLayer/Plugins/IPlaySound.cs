namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// Plays sounds; INativeWindowFactory inherits it, so the factory can play alerts.
    /// </summary>
    public interface IPlaySound
    {
        /// <summary>
        /// Play a sound from WAV file
        /// </summary>
        /// <param name="filePath">Path to WAV audio file</param>
        void PlaySound(string filePath);
    }

}
