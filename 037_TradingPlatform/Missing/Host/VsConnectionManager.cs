namespace TradingPlatform.PresentationLayer
{
    /// <summary>
    /// The settings of the Visual Studio extension link (port, on/off) that SettingsManager saves and loads. The link
    /// itself (Tests/Hooks/VSExtensionConnector) is out of the build: the extension's protocol
    /// (VisualStudioExtension.TransportProtocol) and its debug handlers are absent, so no listener is started.
    /// </summary>
    internal sealed class VsConnectionManager : IDisposable
    {
        /// <summary>The port the extension connects to until the settings name another.</summary>
        public int PortNumber { get; set; }

        public bool Enable { get; set; }

        public void Initialize()
        {
            this.PortNumber = 21000;
        }

        public void Dispose()
        {
            this.Enable = false;
        }
    }
}
