/*
 * Manages saved layout templates, each stored as one file in the templates folder. It lists them,
 * saves plugins into new templates, renames, deletes and applies them, and finds the templates
 * that hold settings for a given plugin. The template list is read lazily from disk using only
 * meta information. A second cache maps plugin names to matching template names, and
 * RecacheBindTemplates drops both caches after each change so the next read rescans the folder.
 * Save, Rename and SaveAs do not touch files themselves. They open a plugin through an application
 * command, passing Renamable entities and a callback, and the On…Command method that the callback
 * invokes does the file work. Settings persists the list of favorite template names.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer
{
    /// <summary>
    /// Represents templates manager
    /// </summary>
    public class TemplatesManager : IDisposable, ICustomizable
    {
        /// <summary>
        /// Templates cache
        /// </summary>
        private List<TemplateInfo> templates;

        /// <summary>
        /// Template name
        /// </summary>
        private const string TemplateName = "Template";

        /// <summary>
        /// Holds template names. Settings writes it out as a group of string items and rebuilds it
        /// from that group when settings are restored.
        /// </summary>
        public List<string> FavoritesTemplates = new List<string>();

        /// <summary>
        /// Action is invoked when templates list is updated
        /// </summary>
        public event Action OnTemplatesListUpdated;

        /// <summary>
        /// Gets templates list
        /// </summary>
        public List<TemplateInfo> Templates
        {
            get
            {
                // The field is null at first and after each RecacheBindTemplates, so the next read
                // scans the templates folder again.
                if (this.templates == null)
                {
                    this.templates = LoadTemplates();
                }
                return this.templates;
            }
        }

        /// <summary>
        /// Initialize templates manager
        /// </summary>
        public void Initialize()
        {

            // Runs the folder check on the templates folder that LoadTemplates and the save
            // callbacks read and write.
            FilesHelper.CheckFolder(FilesHelper.PathTemplatesFolder);
        }

        /// <summary>
        /// Save template
        /// </summary>
        internal void Save(List<IPlugin> recalcPlugins,  bool showsettingtemplate, string shortname = null)
        {
            List<string> excludetemplatenames = null;

            try
            {
                // The existing names are given to the dialog as ExcludeNames. The same list is
                // captured by the callback, so OnSaveTemplateCommand can tell when a chosen name
                // overwrites an existing template.
                excludetemplatenames = this.Templates.Select(a => a.Name).ToList();
                // An empty or null shortname is replaced by the first free generated name.
                string tempname = string.IsNullOrEmpty(shortname) ? this.GenerateTemplateName() : shortname;
                var renameentity = new Renamable
                {
                    Name = tempname,
                    ExcludeNames = excludetemplatenames,
                };

                // The short-name entity starts with the first free letter. The callback receives
                // this same instance, so it reads the short name the dialog left in it.
                var renameentity2 = new Renamable
                {
                    Name = this.GenerateShortName(),
                };

                // The callback forwards its two flags as saveAccount and saveSymbol, in that
                // order, together with the captured plugins, names and short-name entity.
                Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
                {
                    Name = a.bt.낒냪(),
                    Parameters = new PluginParameters(a.bt.낗(), renameentity).Add(a.bt.넌낥(), renameentity2).Add(a.bt.넌낼(), showsettingtemplate).Add(a.bt.낒냄(), excludetemplatenames).Add(a.bt.냕(), a.bt.넌냥()).Add(a.bt.냀(), a.bt.넌냽()).Add(a.bt.낒냎(), new Action<IRenamable,bool,bool>((r,t1,t2)=> this.OnSaveTemplateCommand(r,recalcPlugins,excludetemplatenames,renameentity2,t1,t2)))
                });
            }
            catch (Exception ex)
            {
                // Failures while opening the dialog are logged and not rethrown.
                Core.Instance.Loggers.Log(ex, a.bt.넌낝(), LoggingLevel.Error);
            }
        }

        /// <summary>
        /// Delete template
        /// </summary>
        internal void Delete(TemplateInfo template)
        {
            try
            {
                // The file is deleted only if it still exists, and the caches are dropped without
                // raising OnTemplatesListUpdated.
                if (File.Exists(template.FileName))
                {
                    File.Delete(template.FileName);
                }
                if (template.IsFavorite)
                    template.IsFavorite = false;

                this.RecacheBindTemplates();
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex, a.bt.넌낹(), LoggingLevel.Error);
            }
        }

        /// <summary>
        /// Rename template
        /// </summary>
        internal void Rename(TemplateInfo template, Action updateform)
        {
            try
            {
                var excludetemplatenames = this.Templates.Select(a => a.Name).ToList();
                // The template's own name is removed from the excluded names, so the user can keep
                // the current name and change only the short name.
                excludetemplatenames.Remove(template.Name);
                var renameentity = new Renamable
                {
                    Name = template.Name,
                    ExcludeNames = excludetemplatenames,
                };

                var renameentity2 = new Renamable
                {
                    Name = template.ShortName,
                };

                // This callback ignores the dialog's two flags and passes on the template being
                // renamed, the new name and the short-name entity.
                Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
                {
                    Name = a.bt.낒냪(),
                    Parameters = new PluginParameters(a.bt.낗(), renameentity).Add(a.bt.넌낥(), renameentity2).Add(a.bt.냕(), a.bt.넌내()).Add(a.bt.냀(), a.bt.넌냽()).Add(a.bt.낒냎(), new Action<IRenamable, bool, bool>((r, t1, t2) => this.OnRenameCommand(template, r, renameentity2, updateform)))
                });
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex, a.bt.넌내(), LoggingLevel.Error);
            }
        }

        /// <summary>
        /// Save plugin as
        /// </summary>
        internal void SaveAs(TradingPlatform.PresentationLayer.Plugins.Plugin plugin)
        {
            try
            {
                // The dialog receives whether the plugin allows saving symbol and account, and
                // hands back three flags that go to OnSavePluginAsCommand.
                Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
                {
                    Name = a.bt.넌낯(),
                    Parameters = new PluginParameters(a.bt.냕(), a.bt.넌낪()).Add(a.bt.낗(), plugin.PluginInfo.AllowSaveSymbolAndAccountToTemplate).Add(a.bt.낒냎(), new Action<bool, bool, bool>((showsettingtemplate, saveaccount, savesymbol) => this.OnSavePluginAsCommand(plugin, showsettingtemplate, saveaccount, savesymbol)))
                });
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex, a.bt.넌낝(), LoggingLevel.Error);
            }
        }

        /// <summary>
        /// Loads the given template and applies its settings
        /// </summary>
        internal void Default(TemplateInfo tempate)
        {
            try
            {
                // Template.Load does all the work. The instance is disposed as soon as loading
                // returns, and errors are only logged.
                using (Template template = new Template())
                {
                    template.Load(tempate.FileName);
                }
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }

        /// <summary>
        /// Gets templates for plugin
        /// </summary>
        internal List<string> GetTemplatesForPlugin(string plugin)
        {
            var result = new List<string>();
            // An empty or null plugin name gets an empty list that is not cached.
            if (string.IsNullOrEmpty(plugin))
                return result;

            // A cached hit returns the same list instance stored earlier.
            if (this.cachebind.TryGetValue(plugin, out List<string> res))
                return res;
 
            foreach (var template in this.Templates)
            {
                try
                {

                    using (TemplateExtractSettings itemsetting = new TemplateExtractSettings() { Plugin = plugin })
                    {
                        itemsetting.Load(template.FileName);
                        // A template is listed only when settings were extracted for this plugin
                        // and PluginsCount is exactly 1.
                        if (itemsetting.Loadedsettings != null && itemsetting.PluginsCount == 1)
                        {
                            result.Add(template.Name);
                        }

                    }
                }
                catch (Exception ex)
                {
                    // A template file that fails to load is logged and skipped, and the other
                    // templates are still checked.
                    Core.Instance.Loggers.Log(ex);
                }
            }

            // Storing the result lets later calls for this plugin skip the file scan until
            // RecacheBindTemplates clears the cache.
            if (result != null)
                this.cachebind[plugin] = result;

            return result;
        }

        internal IList<SettingItem> GetSettingTemplate(string name, string pluginname)
        {
            // Templates are matched by exact Name. An unknown name returns null, and so does a
            // load failure after it is logged.
            var tempate = this.Templates.FirstOrDefault(s => s.Name == name);
            if (tempate == null)
                return null; 

            try
            {
                using (TemplateExtractSettings itemsetting = new TemplateExtractSettings() { Plugin = pluginname })
                {
                    itemsetting.Load(tempate.FileName);
                    return itemsetting.Loadedsettings;
                }

            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }

            return null;
        }

        /// <summary>
        /// Saves the plugins into a template after the name was confirmed
        /// </summary>
        private void OnSaveTemplateCommand(IRenamable renamable, List<IPlugin> plugins, List<string> excludeNames, Renamable shortName, bool saveAccount, bool saveSymbol)
        {
            // Callback results that are not a Renamable are ignored, and nothing is saved.
            var renamed = renamable as Renamable;
            if (renamed == null)
                return;

            // When the chosen name belongs to an existing template, that template's short name
            // wins over the dialog's. For example, saving over Template1 with short name B keeps
            // Template1's stored short name A.
            if (excludeNames.Contains(renamable.Name))
                shortName.Name = this.Templates.FirstOrDefault(t => t.Name == renamable.Name)?.ShortName;

            using (Template template = new Template() { ShortName = shortName.Name })
            {
                foreach (IPlugin plugin in plugins)
                    template.AddPlugin(plugin);

                // The file name is the chosen name plus a fixed suffix, so reusing a name writes
                // over the same file.
                string fileName = renamed.Name + a.bt.낒낡();
                string path = Path.Combine(FilesHelper.PathTemplatesFolder, fileName);
                template.Save(path, saveAccount, saveSymbol);
            }

            this.RecacheBindTemplates();
        }

        /// <summary>
        /// Applies new name and short name to the template
        /// </summary>
        private void OnRenameCommand(TemplateInfo template, IRenamable renamable, Renamable shortName, Action updateform)
        {
            if (!(renamable is Renamable))
                return;

            bool changed = false;
            string fileName = template.FileName;

            // A name change copies the file's text to the new path and then removes the old file.
            // fileName then points at the new file, so the meta update below edits the file that
            // remains.
            if (template.Name != renamable.Name)
            {
                // The old path is rebuilt from the template's Name and the fixed suffix, not taken
                // from its FileName.
                string oldPath = Path.Combine(FilesHelper.PathTemplatesFolder, template.Name + a.bt.낒낡());
                string newPath = Path.Combine(FilesHelper.PathTemplatesFolder, renamable.Name + a.bt.낒낡());
                File.WriteAllText(newPath, File.ReadAllText(oldPath));
                if (File.Exists(oldPath))
                    File.Delete(oldPath);

                fileName = newPath;
                changed = true;
            }

            // A changed short name is written into the file's meta information, after any move
            // above.
            if (shortName.Name != template.ShortName)
            {
                PluginContainer.ChangeMetaInformation(fileName, new List<SettingItem>() { new SettingItemString(a.bt.냎냞(), shortName.Name) });
                changed = true;
            }

            this.RecacheBindTemplates();

            // The form is refreshed only when the name or the short name actually changed.
            if (changed && updateform != null)
                updateform();
        }

        /// <summary>
        /// Saves current plugin settings as default and notifies user
        /// </summary>
        private void OnSavePluginAsCommand(TradingPlatform.PresentationLayer.Plugins.Plugin plugin, bool showsettingtemplate, bool saveaccount, bool savesymbol)
        {
            // Dispatcher.Invoke runs the save on the UI dispatcher and waits for it, so the
            // notification is shown only after saving returns.
            Application.Instance.Dispatcher.Invoke(new Action(() => plugin.SaveCurrentSettingsAsDefault(showsettingtemplate, saveaccount, savesymbol)));
            Application.Instance.Notifications.ShowNotification(a.bt.냎냸(), a.bt.냎낸(), a.bt.낒냬(), NativeWindowDefaultPositionType.BottomRight, null);
        }

        /// <summary>
        /// Generate tempate name
        /// </summary>
        private string GenerateTemplateName()
        {
            var existtempnames = this.Templates;

            int startrange = 1;

            // Finds the smallest positive number not yet used after the fixed prefix, so gaps are
            // reused. With only prefix2 present it returns prefix1, and with prefix1 and prefix2
            // present it returns prefix3.
            while (existtempnames.FirstOrDefault(m => m.Name == a.bt.넌낱() + startrange.ToString()) != null)
                startrange++;

            return a.bt.넌낱() + startrange.ToString();
        }

        /// <summary>
        /// Generete short name
        /// </summary>
        private string GenerateShortName()
        {
            var existshortnames = new Dictionary<string, bool>();
            var existtempnames = this.Templates;

            // Short names are gathered into a dictionary used as a set, so duplicate short names
            // count once.
            existtempnames.ForEach(a => existshortnames[a.ShortName] = true);
 
            // Code points 65 to 90 are the letters A to Z, tried in order. With A and B taken it
            // returns C, and when all 26 are taken it falls back to a fixed string.
            for (int startrange = 65; startrange < 91; startrange++)
            {
                var one = char.ConvertFromUtf32(startrange).ToUpper();
                if (!existshortnames.ContainsKey(one))
                    return one;
            }
           
            return a.bt.넌냓();
        }

        /// <summary>
        /// Loads templates list from templates folder
        /// </summary>
        /// <returns>templates list</returns>
        private static List<TemplateInfo> LoadTemplates()
        {
            // Any exception stops the scan, and the templates read before the failure are still
            // returned.
            var list = new List<TemplateInfo>();
            try
            {
                // retriving files from templates folder
                var files = Directory.GetFiles(FilesHelper.PathTemplatesFolder);
                for (int i = 0; i < files.Length; i++)
                {
                    // template name
                    var templateName = Path.GetFileNameWithoutExtension(files[i]);
                    var temp = new Template();
                    // Only meta information is loaded, enough to read ShortName. Name and Title
                    // both come from the file name without its extension, and FileName keeps the
                    // full path.
                    temp.Load(files[i], loadOnlyMetaInfo: true);
                    // found template adding to the templates list
                    var template = new TemplateInfo
                                       {
                                           Name = templateName,
                                           Title = templateName,
                                           FileName = files[i],
                                           ShortName = temp.ShortName
                                       };
                    list.Add(template);
                }
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
            return list;
        }

        /// <summary>
        /// Maps a plugin name to the template names found for it by GetTemplatesForPlugin.
        /// </summary>
        Dictionary<string, List<string>> cachebind = new Dictionary<string, List<string>>();

        /// <summary>
        /// Both caches are dropped together so they cannot disagree. The calls inside this class
        /// pass no argument, so they never raise OnTemplatesListUpdated.
        /// </summary>
        public void RecacheBindTemplates(bool callUpdate = false)
        {
            this.templates = null;
            this.cachebind.Clear();

            if (callUpdate)
                OnTemplatesListUpdated?.Invoke();
        }

        public IList<SettingItem> Settings
        {
            get
            {
                List<SettingItem> settings = new List<SettingItem>();

                var allFavoritesInside = new List<SettingItem>();

                foreach (var item in this.FavoritesTemplates)
                {
                    // Each favorite becomes a string item whose name is the template name and
                    // whose value is empty. The setter reads only the name back.
                    allFavoritesInside.Add(new SettingItemString(item, string.Empty));
                }


                // The favorites group is shown only in edit mode.
                settings.Add(new SettingItemGroup(a.bt.넌냷(), allFavoritesInside) { VisibilityMode =  VisibilityMode.VisibleInOnlyEditMode });
               
                return settings;
            }
            set
            {
                // If the group is missing or its value is not a list, the current favorites are
                // kept. Otherwise the list is replaced by the item names.
                var old = value.GetItemByName(a.bt.넌냷()) as SettingItemGroup;
                if (old != null)
                {
                    var lst = old.Value as List<SettingItem>;
                    if (lst != null)
                    {
                        var list = new List<string>();
                        foreach (SettingItemString item in lst)
                        {
                            list.Add(item.Name);
                        }
                        this.FavoritesTemplates = list;
                    }
                }
            }
        }

        /// <summary>
        /// Releases resources
        /// </summary>
        public void Dispose()
        {
        }
    }
}
