/*
 * Provides a base for panels that own bound child panels. It keeps the children's IDs in the
 * settings, turns them back into plugins after loading, and adds header menu actions, a close
 * prompt and always-on-top handling. The Settings setter stores the IDs in childIDtoRestore, and
 * ReplaceGUID can remap them. AttachChilds later looks up each ID, hands the found plugins to
 * FitBindPanelWindow and clears the list. Until then the Settings getter writes the pending IDs
 * back, so a save made before attaching keeps the bindings.
 */
namespace BindPanel
{
    using System;
    using System.Collections.Generic;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.PresentationLayer.Plugins;

    /// <summary>
    /// Основной класс плагина
    /// </summary>
    public abstract class ContainerPlugin : Plugin
    {
        /// <summary>
        /// Привязанные панели к данному котроллеру
        /// </summary>
        protected List<IPlugin> childPlugins;

        /// <summary>
        /// Восстановленные при загрузке привязки
        /// </summary>
        protected List<string> childIDtoRestore;

        /// <summary>
        /// Пункт меню "поверх всех окон"
        /// </summary>
        protected NativeMenuItem topMostMenuItem;

        /// <summary>
        /// Name of the application setting that turns the close prompt on; Close asks only when
        /// this setting holds the boolean true.
        /// </summary>
        protected abstract string CloseConfirmSettingName
        {
            get;
        }

        /// <summary>
        /// Конструктор
        /// </summary>
        public ContainerPlugin()
            : base()
        {
            // Only the child list is created here; childIDtoRestore stays null until the Settings
            // setter fills it, and null means nothing is waiting to be attached.
            this.childPlugins = new List<IPlugin>();
        }

        #region Protected
        /// <summary>
        /// Метод привязки уже инициализированных панелей
        /// </summary>
        protected virtual void AttachChilds()
        {
            // Does nothing when no IDs came from the settings or when they were already attached.
            if (this.childIDtoRestore != null)
            {
                var childs = new List<IPlugin>();
                for (int i = 0; i < this.childIDtoRestore.Count; i++)
                {
                    // Each ID is looked up through an application command, and the callback adds
                    // the plugin only when one was found. Unknown IDs are dropped silently, and
                    // FitBindPanelWindow gets only the plugins collected by the time the loop
                    // ends.
                    Application.Instance.SendCommand(new ApplicationCommandGetPluginByID
                    {
                        ID = this.childIDtoRestore[i],
                        CallerPlugin = this,
                        CommandCallback = delegate (IPlugin p)
                        {
                            if (p != null)
                            {
                                childs.Add(p);
                            }
                        }
                    });
                }

                this.FitBindPanelWindow(childs);
                // Clearing the pending IDs makes a repeated call do nothing and switches the
                // Settings getter to saving the attached childPlugins instead.
                this.childIDtoRestore = null;
            }
        }

        /// <summary>
        /// Hook for derived panels to arrange the resolved children; the base version does nothing.
        /// </summary>
        protected virtual void FitBindPanelWindow(List<IPlugin> allPlugins) { }

        /// <summary>
        /// Метод разрыва привязки
        /// </summary>
        protected virtual void Unbind(bool correctPosition = true) { }

        /// <summary>
        /// Заменить GUIDы ссылок в плагине
        /// </summary>
        public override void ReplaceGUID(Dictionary<string, string> guidMaps)
        {
            base.ReplaceGUID(guidMaps);
            if (this.childIDtoRestore != null)
            {
                for (int i = 0; i < this.childIDtoRestore.Count; i++)
                {
                    string id;
                    // IDs with no entry in the map stay as they are, so pending [a, b] with map
                    // {a: x} becomes [x, b]. Only the pending IDs are remapped, not the already
                    // attached childPlugins.
                    if (guidMaps.TryGetValue(this.childIDtoRestore[i], out id))
                    {
                        this.childIDtoRestore[i] = id;
                    }
                }
            }
        }

        protected void OnHeaderContextMenuClick(NativeMenuItem item)
        {
            // The menu item's Tag selects the action; a tag not listed here does nothing.
            switch (item.Tag.ToString())
            {
                case "saveTemplate":
                    base.SaveTemplateClick(null);
                    break;
                case "rename":
                    // The rename panel gets a CustomBindName wrapper, so a rename changes this
                    // container's CustomTitle.
                    Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
                    {
                        Name = "RenamePlugin",
                        Parameters = new PluginParameters("PARAMETER", new CustomBindName(this))
                    });
                    break;
                case "unbind":
                    this.Unbind();
                    break;
                case "createBind":
                    base.OnBinderClick(null);
                    break;
                case "topMost":
                    // The toggle is skipped when the panel has no window of its own.
                    if (this.Window != null)
                    {
                        this.Window.TopMostNative = !this.Window.TopMostNative;
                    }

                    break;
            }
        }

        public override List<IPlugin> GetPanelsForSaveTemplate()
        {
            List<IPlugin> list = new List<IPlugin>();
            // Each child that is a Plugin adds its own template panels, so nested containers are
            // collected recursively, and children of other IPlugin types are skipped. The base
            // panels are appended after all children.
            foreach (IPlugin childPlugin in this.childPlugins)
            {
                if (childPlugin is Plugin plugin)
                {
                    list.AddRange(plugin.GetPanelsForSaveTemplate());
                }
            }

            list.AddRange(base.GetPanelsForSaveTemplate());
            return list;
        }
        #endregion

        protected override void ShowContextMenu(NativeContextMenu contextMenu)
        {
            // With no standalone window, or when shown as a child, the top-most item is hidden.
            // Otherwise its check mark is synced with the window's current state just before the
            // menu opens.
            if (this.Window == null || this.ChildMode)
            {
                if (this.topMostMenuItem != null)
                    this.topMostMenuItem.Visible = false;
            }
            else
            {
                if (this.topMostMenuItem != null)
                    this.topMostMenuItem.Checked = this.Window.TopMostNative;
            }

            base.ShowContextMenu(contextMenu);
        }

        public override bool Close(Action onSuccess, PluginClosingContext context = PluginClosingContext.Automatic)
        {
            // Only a user-started close that has not already been confirmed can prompt; automatic
            // closes go straight to the base.
            if (context == PluginClosingContext.User && !IsClosedAlready)
            {
                var messageBoxParams = new MessageBoxParameters();
                if (Application.Instance.Settings.GetSettingValue(this.CloseConfirmSettingName) is bool settingValue && settingValue)
                {
                    messageBoxParams.Message = loc._("Close " + this.PluginInfo.Title + " ?");
                    messageBoxParams.Buttons = MessageBoxButton.YesNo;
                    messageBoxParams.AllowShowNextTime = true;
                    messageBoxParams.NotShowNextTime = false;
                    messageBoxParams.Callback = (result =>
                    {
                        // The "don't show again" choice is stored whatever the answer, so ticking
                        // it turns the prompt off for later closes.
                        Application.Instance.Settings.SetSettingValue(this.CloseConfirmSettingName, !messageBoxParams.NotShowNextTime);
                        if (result == MessageBoxResult.Yes)
                        {
                            // The flag is set before the window closes so that a further user
                            // close of this panel skips the prompt.
                            this.IsClosedAlready = true;
                            this.Window.Close();
                        }
                    });

                    Application.Instance.Notifications.ShowMessageBox(messageBoxParams, "mainwindowclosing");
                    // True is returned while the dialog is still open; the actual close happens
                    // only in the callback, on Yes.
                    return true;
                }
            }

            return base.Close(onSuccess, context);
        }

        #region settings generation
        /// <summary>
        /// Сохранение и загрузка настроек плагина
        /// </summary>
        /// <value>Коллекция с реквизитами</value>
        public override IList<SettingItem> Settings
        {
            get
            {
                var settings = base.Settings;

                // Errors while adding the extra items are logged, and the base settings are still
                // returned, possibly without those items.
                try
                {
                    // While IDs loaded from settings are still pending, they are saved back as
                    // they are, with empty names. Otherwise each attached child is saved with its
                    // name and ID. This keeps bindings that were never attached.
                    var childsSettings = new List<SettingItem>();

                    // forse restore all childs plugins
                    if (this.childIDtoRestore == null)
                        this.childPlugins.ForEach((ph) => childsSettings.Add(new SettingItemString(ph.Name, ph.ID)
                        {
                            VisibilityMode = VisibilityMode.Show,
                        }));
                    else
                        this.childIDtoRestore.ForEach((st) => childsSettings.Add(new SettingItemString(string.Empty, st)
                        {
                            VisibilityMode = VisibilityMode.Show
                        }));

                    settings.Add(new SettingItemGroup("childPlugins", childsSettings));

                    // TopMost is saved only when the panel has its own window.
                    if (this.Window != null)
                        settings.Add(new SettingItemBoolean("TopMost", this.Window.TopMostNative)
                        {
                            VisibilityMode = VisibilityMode.Show
                        });
                }
                catch (Exception e)
                {
                    Core.Instance.Loggers.Log(e);
                }

                return settings;
            }

            set
            {
                base.Settings = value;

                var items1 = value.GetItemByName("childPlugins");
                // Only a non-empty group replaces the pending IDs; a missing or empty group leaves
                // childIDtoRestore as it was. Each item's value is cast to string.
                if (items1 is SettingItemGroup settingItemGroup)
                {
                    // шаблонные плагины могут не сохранить такую группу
                    if (settingItemGroup.Value is List<SettingItem> childsList && childsList.Count > 0)
                    {
                        this.childIDtoRestore = new List<string>();
                        childsList.ForEach(settingItem => this.childIDtoRestore.Add((string)settingItem.Value));
                    }
                }

                if (this.Window != null)
                {
                    // TopMost is restored only if a window exists when the settings are applied.
                    if (value.TryGetItemByName("TopMost", out var item))
                    {
                        this.Window.TopMostNative = (bool)item.Value;
                    }
                }
            }
        }
        #endregion
    }

    /// <summary>
    /// Adapter passed to the rename panel: reading and writing Name go straight to the wrapped
    /// plugin's CustomTitle.
    /// </summary>
    sealed class CustomBindName : IRenamable
    {
        private readonly Plugin plugin;

        public CustomBindName(Plugin plugin)
        {
            this.plugin = plugin;
        }

        public string Name
        {
            get => this.plugin.CustomTitle;
            set => this.plugin.CustomTitle = value;
        }

        /// <summary>
        /// Every name is accepted, and error is left untouched.
        /// </summary>
        public bool IsNameAllowed(string s, ref string error) => true;
    }
}
