using TradingPlatform.PresentationLayer.Plugins;

namespace QuoteBoardPanel.Models
{
    /// <summary>
    /// This class represents a terminal settings. 
    /// <para/>Class is used to get and monitor Terminal settings.
    /// </summary>
    internal sealed class TerminalSettings
    {

        private const string ABBREVIATE_VOLUMES_SETTING_NAME = "AbbreviateVolumes";

        public bool AbbreviateVolumes { get; private set; }

        #region Construction
        public TerminalSettings()
        {
            UpdateSettings();
        }
        #endregion
        #region Update Settings

        public void UpdateSettings()
        {
            // Throws if the setting is missing or is not a bool. Call this again when the terminal
            // settings change.
            AbbreviateVolumes = (bool)Application.Instance.Settings.GetSettingValue(ABBREVIATE_VOLUMES_SETTING_NAME);
        }
        #endregion
    }
}
