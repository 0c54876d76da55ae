/*
 * Finds plugin types that implement PL.IPlugin by scanning several folders and the custom plugins
 * folder. For each concrete type, it calls a public static method found by reflection to get a
 * PluginInfo, and it keeps the accepted entries in a dictionary keyed by name. LoadPlugins must
 * run before Plugins returns anything, because the constructor only creates an empty dictionary.
 * Each type is handled inside its own try block, so a type that throws is logged and skipped while
 * the rest still load.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using PL = TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer
{
    class PluginsManager : IDisposable
    {
        /// <summary>
        /// Keyed by PluginInfo.Name; the first type registered under a name wins, and later ones
        /// with that name are only logged.
        /// </summary>
        Dictionary<string, PL.PluginInfo> plugins;
        const string PLUGINS_FOLDER = "plug-ins";

        public PL.PluginInfo[] Plugins
        {
            get
            {
                // Builds a new array on every call, so callers get a snapshot; it is empty until
                // LoadPlugins has accepted something.
                return plugins.Values.ToArray();
            }
        }

        public PluginsManager()
        {
            plugins = new Dictionary<string, PL.PluginInfo>();
        }

        public void LoadPlugins()
        {
            Core.Instance.Loggers.Log(a.bt.낒냒());

            // The custom folder is created when missing, so the last LoadTypes call below always
            // scans an existing directory.
            string infoPath = Const.CUSTOM_PLUGINS_PATH;
            if (!System.IO.Directory.Exists(infoPath))
            {
                System.IO.Directory.CreateDirectory(infoPath);
            }

            // The same base path is searched four times with different third arguments, and the
            // custom folder once with null; every search recurses into subdirectories.
            List<TypeWrapper> types = AssemblyLoader.LoadTypes(a.bt.낒냿(), typeof(PL.IPlugin), a.bt.낒낫(), System.IO.SearchOption.AllDirectories, false, false);
            types.AddRange(AssemblyLoader.LoadTypes(a.bt.낒냿(), typeof(PL.IPlugin), a.bt.낒넊(), System.IO.SearchOption.AllDirectories, false, false));
            types.AddRange(AssemblyLoader.LoadTypes(a.bt.낒냿(), typeof(PL.IPlugin), a.bt.낒냃(), System.IO.SearchOption.AllDirectories, false, false));
            types.AddRange(AssemblyLoader.LoadTypes(a.bt.낒냿(), typeof(PL.IPlugin), a.bt.널(), System.IO.SearchOption.AllDirectories, false, false));
            types.AddRange(AssemblyLoader.LoadTypes(infoPath, typeof(PL.IPlugin), null, System.IO.SearchOption.AllDirectories, false, false));

            // When nothing is found, the method logs and returns early, leaving the dictionary
            // unchanged.
            if (!types.Any())
            {
                Core.Instance.Loggers.Log(a.bt.낒넇());
                return;
            }

            Core.Instance.Loggers.Log(a.bt.낒냾() + types.Count + a.bt.낒낖());

            // The explicit Type in this foreach casts each TypeWrapper element to Type.
            foreach (Type type in types)
            {
                try
                {
                    if (type.IsAbstract)
                    {
                        continue;
                    }

                    // The method must be public and static; it is invoked with no instance and no
                    // arguments, and a result that is not a PluginInfo is logged and ignored.
                    var info = type.GetMethod(a.bt.낒넃(), System.Reflection.BindingFlags.Static | System.Reflection.BindingFlags.Public);
                    if (info != null)
                    {
                        PL.PluginInfo pluginInfo = info.Invoke(null, null) as PL.PluginInfo;
                        if (pluginInfo != null)
                        {
                            if (pluginInfo.Group == PL.PluginGroup.Hidden)
                            {
                                continue;
                            }

                            // Window plugins that cache one instance per layout are rejected with
                            // an error-level log entry instead of being registered.
                            if (pluginInfo.WindowParameters.PluginType == PL.PluginType.Window && pluginInfo.WindowParameters.CachingBehavior == PL.CachingBehavior.OneInstancePerLayout)
                            {
                                Core.Instance.Loggers.Log(a.bt.낒냔() + pluginInfo.Name + a.bt.낒냦(), LoggingLevel.Error);
                                continue;
                            }


                            if (!plugins.ContainsKey(pluginInfo.Name))
                            {
                                // Type is set only on accepted entries, just before registration,
                                // so RegisterPlugin can use that type's assembly location.
                                pluginInfo.Type = type;
                                plugins.Add(pluginInfo.Name, pluginInfo);
                                loc.RegisterPlugin(pluginInfo.FolderName, pluginInfo.Type.Assembly.Location);
                                Core.Instance.Loggers.Log(a.bt.낒냾() + pluginInfo.Name + a.bt.낒냳());
                            }
                            else
                            {
                                Core.Instance.Loggers.Log(a.bt.낒냾() + type.Name + a.bt.낒넋());
                            }
                        }
                        else
                        {
                            Core.Instance.Loggers.Log(a.bt.낒냾() + type.Name + a.bt.낒냍());
                        }
                    }
                    else
                    {
                        Core.Instance.Loggers.Log(a.bt.낒냾() + type.Name + a.bt.낒냉());
                    }
                }
                catch (Exception ex)
                {
                    Core.Instance.Loggers.Log(ex);
                }
            }

            Core.Instance.Loggers.Log(a.bt.낒냰());
        }

        public void Dispose()
        {
        }
    }
}
