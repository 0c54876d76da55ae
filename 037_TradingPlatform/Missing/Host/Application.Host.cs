using TradingPlatform.PresentationLayer.Exporting;

namespace TradingPlatform.PresentationLayer
{
    // The members of Application the files call and nothing defines: its constructor (it creates the managers the
    // readonly fields hold) and two commands.
    public partial class Application
    {
        private Application()
        {
            this.pluginsManager = new PluginsManager();
            this.settingsManager = new SettingsManager();
            this.soundManager = new SoundsManager();
            this.updatesManager = new UpdatesManager();
            this.commandsProcessor = new CommandsProcessor();
            this.themesManager = new ThemesManager();
            this.windowsFormsManager = new WorkspacesManager();
            this.exporterManager = new ExporterManager();
            this.alertsManager = new CustomActions.AlertsManager();
            this.templatesManager = new TemplatesManager();
            this.indicatorsTemplatesManager = new IndicatorsTemplatesManager();
            this.LinkingManager = new LinkingManager();
            this.vsConnectionManager = new VsConnectionManager();
            this.privacySettings = new PrivacySettings();
            this.hotkeys = new System.Collections.Generic.List<Plugins.Hotkeys.Hotkey>();
        }

        /// <summary>Starts the auto-save countdown anew (after a workspace was added, renamed or changed).</summary>
        internal void RunSavingTimer()
        {
            this.saveSettingTact = 0;
        }

        /// <summary>Locks the application behind its PIN now (the lock hotkey and command).</summary>
        internal void LockApplication()
        {
            this.activityWatcher?.Lock();
        }
    }
}
