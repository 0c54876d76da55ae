/*
 * Keeps indicator setting groups as XML templates, one file per template in
 * FilesHelper.PathIndicatorsTemplatesFolder. The template list is read lazily from the file names
 * in that folder. Each operation that changes files sets the cache to null, so the next access to
 * Templates reads the folder again. Adding and renaming open a rename plugin and do their file
 * work in the callback it receives. Removal waits for a Yes in a confirmation dialog.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Serialization;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Hotkeys;

namespace TradingPlatform.PresentationLayer
{
    public class IndicatorsTemplatesManager: IDisposable
    {
        #region Properties

        private const string GROUP_NAME = "Indicator group";

        private List<string> templates;
        public List<string> Templates
        {
            get
            { 
                // The list is read on first access and again after any change sets templates to
                // null.
                if (templates == null)
                    templates = ReadTempplatesList();
                return templates;
            }
        }

        #endregion

        #region Methods

        public void Initialize()
        {
            FilesHelper.CheckFolder(FilesHelper.PathIndicatorsTemplatesFolder);
        }

        internal void AddNewTemplate(SettingItemGroup group, string name = null)
        {
            try
            {
                // ExcludeNames holds every current template name, so the dialog can refuse a name
                // that would overwrite another template's file.
                Renamable renamable = new Renamable()
                {
                    Name = string.IsNullOrEmpty(name) ? GenerateDefaultName() : name,
                    ExcludeNames = this.Templates
                };

                Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
                {
                    Name = a.bt.낒냪(),
                    Parameters = new PluginParameters(a.bt.낗(), renamable)
                        .Add(a.bt.낒냟(), false)
                        .Add(a.bt.낒냄(), Templates)
                        .Add(a.bt.냕(), a.bt.낒넑())
                        .Add(a.bt.냀(), a.bt.낒낵())
                        .Add(a.bt.낒냎(), (Action<IRenamable, bool, bool>)((renamable, save, rename) =>
                        {
                            // The callback ignores objects that are not a Renamable and then
                            // writes the group under the chosen name.
                            if (!(renamable is Renamable))
                                return;
                            string name = renamable.Name + a.bt.낒낡();

                            string pathToTemplate = Path.Combine(FilesHelper.PathIndicatorsTemplatesFolder, name);

                            Serializer.SerializeXML(pathToTemplate, new List<IXElementSerialization>() { group });
                            // Clearing the cache makes the new file appear in Templates on its
                            // next read.
                            this.templates = null;
                        }))
                });
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex, a.bt.낒났());
            }
        }

        internal IList<SettingItem> ReadTemplate(string name)
        {
            // A name not in the list returns null, so callers can tell an unknown template from
            // one that exists but whose file has gone, which returns an empty list.
            if (string.IsNullOrEmpty(Templates.FirstOrDefault(x => x == name)))
                return null;

            List<SettingItem> indicatorItems = new List<SettingItem>();

            string nameToLoad = Path.Combine(FilesHelper.PathIndicatorsTemplatesFolder, name + a.bt.낒낡());
            if (!File.Exists(nameToLoad))
                return indicatorItems;
            double _ = 0;
            // Each deserialized item is cast to SettingItem, so any other item type throws here;
            // the ref value is discarded.
            indicatorItems = Serializer.DeserializeXML(nameToLoad, ref _, GUISettingsItemsFabric.DesserrializationFabric).ConvertAll(x => (SettingItem)x);
            return indicatorItems;
        }

        internal void RenameTemplate(string templateName)
        {
            try
            {
                // The current name is removed from the copy so that keeping the same name is not
                // rejected as a duplicate.
                List<string> excludeNames = new List<string>(Templates);
                excludeNames.Remove(templateName);

                Renamable renamable = new Renamable()
                {
                    Name = templateName,
                    ExcludeNames = excludeNames
                };

                Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
                {
                    Name = a.bt.낒냪(),
                    Parameters = new PluginParameters(a.bt.낗(), renamable)
                        .Add(a.bt.낒냟(), false)
                        .Add(a.bt.냕(), a.bt.낒낲())
                        .Add(a.bt.냀(), a.bt.낒낵())
                        .Add(a.bt.낒냎(), new Action<IRenamable, bool, bool>((renamable, save, rename) =>
                        {
                            if (!(renamable is Renamable))
                                return;
                            // Files change only when the name differs: the contents are copied to
                            // the new file name, then the old file is deleted.
                            if (templateName != renamable.Name)
                            {
                                string oldName = Path.Combine(FilesHelper.PathIndicatorsTemplatesFolder, templateName + a.bt.낒낡());
                                File.WriteAllText(Path.Combine(FilesHelper.PathIndicatorsTemplatesFolder, renamable.Name + a.bt.낒낡()), File.ReadAllText(oldName));
                                if (File.Exists(oldName))
                                    File.Delete(oldName);
                            }

                            this.templates = null;
                        }))
                });
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex, a.bt.낒낲());
            }
        }

        internal void RemoveTemplate(string templateName)
        {
            try
            {
                Application.Instance.ShowConfirmation(loc._(a.bt.낒낕() + templateName + a.bt.낒낢(), null as string, a.bt.낒낶()), result =>
                {
                    if (result == MessageBoxResult.Yes)
                    {
                        string path = Path.Combine(FilesHelper.PathIndicatorsTemplatesFolder, templateName + a.bt.낒낡());
                        if (File.Exists(path))
                            File.Delete(path);

                        // The cache is reset only when the user confirms; any other answer leaves
                        // files and list untouched.
                        templates = null;
                    }
                });
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex, a.bt.낒낾());
            }
        }

        string GenerateDefaultName()
        {
            int cnt = 1;
            // Finds the smallest counter not yet used, e.g. with prefix+1 and prefix+2 taken it
            // returns prefix+3, and with only prefix+2 taken it returns prefix+1.
            while(Templates.FirstOrDefault(x => x == a.bt.낒낓() + cnt.ToString()) != null)
                cnt++;
            return a.bt.낒낓() + cnt.ToString();
        }

        List<string> ReadTempplatesList()
        {
            List<string> res = new List<string>();
            try
            {
                // Every file counts as a template whatever its extension; if the folder is
                // missing, the error is logged and an empty list is returned.
                var fileNames = Directory.GetFiles(FilesHelper.PathIndicatorsTemplatesFolder);
                foreach (var fileName in fileNames)
                {
                    string name = Path.GetFileNameWithoutExtension(fileName);
                    res.Add(name);
                }
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
            return res;
        }

        public void Dispose()
        {
        }
        #endregion
    }
}
