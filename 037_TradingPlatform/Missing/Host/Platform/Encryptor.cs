namespace Platform.Utils
{
    /// <summary>The settings encryption's key material: the host sets the device id as its overlay hash at start
    /// (by reflection), before the settings are read.</summary>
    public static class Encryptor
    {
        public static string OverlayHash { get; set; }

        /// <summary>This machine's device id (035's ProjectX login sends it, and its hash with each request): a
        /// SHA-256 of the machine's and the user's name, the same on every start.</summary>
        public static string UnicDeviceId => System.Convert.ToHexString(System.Security.Cryptography.SHA256.HashData(
            System.Text.Encoding.UTF8.GetBytes(System.Environment.MachineName + "|" + System.Environment.UserName)));
    }
}
