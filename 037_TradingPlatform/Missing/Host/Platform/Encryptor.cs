namespace Platform.Utils
{
    /// <summary>The settings encryption's key material: the host sets the device id as its overlay hash at start
    /// (by reflection), before the settings are read.</summary>
    public static class Encryptor
    {
        public static string OverlayHash { get; set; }
    }
}
