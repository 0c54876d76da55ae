/*
 * Keeps strategy setting templates and per-strategy default settings in memory, keyed by
 * ScriptKey, and mirrors template changes to the platform template store. Cache edits happen under
 * syncRoot and return at once, while the platform write runs on a background task.
 * LoadTemplatesCache fills missing keys from the platform store. The ICustomizable Settings setter
 * restores defaults and templates and then writes any restored script key that the store lacks
 * back to it. Disposing clears both caches and the default lists they hold.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

namespace StrategyManagerPanel.Templates
{
  /// <summary>
  /// Pairs a template name with its settings; GetSettings hands out a new list built from each
  /// item's GetCopy() rather than the stored list.
  /// </summary>
  internal sealed class StrategyTemplateItem
  {
    private readonly IList<SettingItem> settings;

    public string Name { get; private set; }

    public StrategyTemplateItem(string templateName, IList<SettingItem> settings)
    {
      Name = templateName;
      this.settings = settings;
    }

    internal IList<SettingItem> GetSettings()
    {
      return GetCopy(settings);
    }

    /// <summary>
    /// Builds a new list with one GetCopy() result per item, so an empty input gives an empty list,
    /// and a null input throws from Select.
    /// </summary>
    internal static IList<SettingItem> GetCopy(IList<SettingItem> settings)
    {
      return settings.Select(si => si.GetCopy()).ToList();
    }
  }

  internal sealed class StrategyTemplateManager : ICustomizable, IDisposable
  {
    private const string NOTIFICATION_HEADER = "Strategy template";

    /// <summary>
    /// True while a background load runs; it is set under syncRoot so that concurrent
    /// LoadTemplatesCache calls start only one load.
    /// </summary>
    private bool isLoading = false;
    private readonly object syncRoot = new();
    private static StrategyTemplateManager? instance;
    /// <summary>
    /// Holds each default list exactly as passed to SetAsDefault or restored from settings, with no
    /// copy taken, so Dispose clears those same list objects.
    /// </summary>
    private readonly Dictionary<ScriptKey, IList<SettingItem>> defaultsCache;
    /// <summary>
    /// Templates for each script key, kept in a SortedDictionary so GetAvailableTemplates returns
    /// them in name order under the default string comparer.
    /// </summary>
    private readonly Dictionary<ScriptKey, SortedDictionary<string, StrategyTemplateItem>> templatesCache;

    public static StrategyTemplateManager Instance
    {
      get
      {
        // Created on first access and reused afterwards; the constructor is private, so this is
        // the only way to get an instance.
        instance ??= new();

        return instance;
      }
    }

    private StrategyTemplateManager()
    {
      defaultsCache = new Dictionary<ScriptKey, IList<SettingItem>>();
      templatesCache = new Dictionary<ScriptKey, SortedDictionary<string, StrategyTemplateItem>>();
    }

    /// <summary>
    /// Returns at once; a call made while a load is still running is dropped, not queued.
    /// </summary>
    internal void LoadTemplatesCache(bool forceReload = false)
    {
      lock (syncRoot)
      {
        if (isLoading == true)
          return;

        isLoading = true;
      }

      // The isLoading flag is set under the lock before the task starts, so only one load runs
      // at a time. forceReload is not read.
      _ = Task.Factory.StartNew(() =>
      {
        try
        {
          LoadTemplatesFromFolder();
        }
        catch (Exception ex)
        {
          Core.Instance.Loggers.Log(ex, "ReloadStrategyTemplatesCache");
        }
        finally
        {
          // Cleared in finally so that a load that threw does not block every later load.
          isLoading = false;
        }
      });
    }

    internal void SetAsDefault(ScriptKey key, IList<SettingItem> settingItems)
    {
      // Overwrites any earlier default for the key.
      defaultsCache[key] = settingItems;
    }

    internal bool TryGetDefaultSettigns(ScriptKey key, out IList<SettingItem>? settings)
    {
      settings = null;

      if (defaultsCache.TryGetValue(key, out IList<SettingItem>? value) == false)
        return false;

      // A copy is returned so callers can edit their settings without changing the cached default.
      settings = StrategyTemplateItem.GetCopy(value);

      return true;
    }

    internal bool HasTemplates(ScriptKey scriptKey)
    {
      lock (syncRoot)
        return templatesCache.ContainsKey(scriptKey) && templatesCache[scriptKey].Count > 0;
    }

    internal IList<StrategyTemplateItem> GetAvailableTemplates(ScriptKey scriptKey)
    {
      lock (syncRoot)
      {
        if (templatesCache.TryGetValue(scriptKey, out SortedDictionary<string, StrategyTemplateItem>? value))
          return value.Values.ToList();
      }

      return new List<StrategyTemplateItem>();
    }

    /// <summary>
    /// Returns false when the name already exists for the key, otherwise true as soon as the cache
    /// holds the template, before the platform write has finished.
    /// </summary>
    internal bool CreateStrategyTemplate(ScriptKey scriptKey, string templateName, IList<SettingItem> settings)
    {
      lock (syncRoot)
      {
        if (templatesCache.TryGetValue(scriptKey, out SortedDictionary<string, StrategyTemplateItem>? namesCollection) == false)
        {
          namesCollection = new SortedDictionary<string, StrategyTemplateItem>();
          templatesCache[scriptKey] = namesCollection;
        }

        if (namesCollection.ContainsKey(templateName))
          return false;

        // The cache keeps a copy, while the background task writes the caller's own settings list.
        namesCollection.Add(templateName, new StrategyTemplateItem(templateName, StrategyTemplateItem.GetCopy(settings)));
      }

      // The platform write runs outside the lock; its result only decides whether the "SAVED"
      // notification appears.
      _ = Task.Factory.StartNew(() =>
      {
        if (Application.Instance.Settings.CreateTemplate(TemplateType.Strategy, scriptKey.ScriptName, templateName, settings))
          Application.Instance.Notifications.ShowNotification(NOTIFICATION_HEADER, "SAVED", "ok");
      });

      return true;
    }

    /// <summary>
    /// Returns false when the key or the name is missing; the template keeps its name and only its
    /// settings change.
    /// </summary>
    internal bool ReplaceStrategyTemplate(ScriptKey scriptKey, string replaceName, IList<SettingItem> settings)
    {
      StrategyTemplateItem? oldTemplate;
      StrategyTemplateItem newTemplate;
      lock (syncRoot)
      {
        if (templatesCache.TryGetValue(scriptKey, out SortedDictionary<string, StrategyTemplateItem>? namesCollection) == false)
          return false;

        if (namesCollection.TryGetValue(replaceName, out oldTemplate) == false)
          return false;

        newTemplate = namesCollection[replaceName] = new StrategyTemplateItem(replaceName, StrategyTemplateItem.GetCopy(settings));
      }

      // The stored template is deleted and then recreated under the same name, with no
      // notification.
      _ = Task.Factory.StartNew(() =>
      {
        _ = Application.Instance.Settings.RemoveTemplate(TemplateType.Strategy, scriptKey.ScriptName, oldTemplate.Name);
        _ = Application.Instance.Settings.CreateTemplate(TemplateType.Strategy, scriptKey.ScriptName, oldTemplate.Name, newTemplate.GetSettings());
      });

      return true;
    }

    /// <summary>
    /// Returns false if oldName is absent or newName already belongs to another template; if the
    /// two names are equal, the entry is rebuilt in place.
    /// </summary>
    internal bool RenameStrategyTemplate(ScriptKey scriptKey, string oldName, string newName)
    {
      StrategyTemplateItem newTemplate;
      lock (syncRoot)
      {
        if (templatesCache.TryGetValue(scriptKey, out SortedDictionary<string, StrategyTemplateItem>? namesCollection) == false)
          return false;

        if (namesCollection.TryGetValue(oldName, out StrategyTemplateItem? template) == false)
          return false;

        if (oldName != newName && namesCollection.ContainsKey(newName))
          return false;

        // A fresh item is built because Name has a private setter, and the settings are copied so
        // the new entry shares no SettingItem objects with the old one. A newName already used by
        // another template is refused above.
        newTemplate = new(newName, template.GetSettings());

        _ = namesCollection.Remove(oldName);
        namesCollection.Add(newName, newTemplate);
      }

      // The old name is removed from the platform store first, and the template is then created
      // under the new name.
      _ = Task.Factory.StartNew(() =>
      {
        _ = Application.Instance.Settings.RemoveTemplate(TemplateType.Strategy, scriptKey.ScriptName, oldName);

        if (Application.Instance.Settings.CreateTemplate(TemplateType.Strategy, scriptKey.ScriptName, newName, newTemplate.GetSettings()))
          Application.Instance.Notifications.ShowNotification(NOTIFICATION_HEADER, "UPDATED", "ok");
      });

      return true;
    }

    /// <summary>
    /// Returns true whenever the key exists, even if no template has that name; it returns false
    /// only for an unknown key.
    /// </summary>
    internal bool RemoveStrategyTemplate(ScriptKey scriptKey, string name)
    {
      lock (syncRoot)
      {
        if (templatesCache.TryGetValue(scriptKey, out SortedDictionary<string, StrategyTemplateItem>? namesCollection) == false)
          return false;

        _ = namesCollection.Remove(name);
        // Dropping an emptied dictionary makes HasTemplates false for the key, and a later Create
        // starts with a fresh collection.
        if (namesCollection.Count == 0)
          _ = templatesCache.Remove(scriptKey);
      }

      _ = Task.Factory.StartNew(() =>
      {
        if (Application.Instance.Settings.RemoveTemplate(TemplateType.Strategy, scriptKey.ScriptName, name))
          Application.Instance.Notifications.ShowNotification(NOTIFICATION_HEADER, "REMOVED", "ok");
      });

      return true;
    }

    /// <summary>
    /// Reads the platform templates for every strategy name. Each template's ScriptKey comes from
    /// its "ScriptKey" item, and the "ScriptKey" and "Name" items are stripped from the stored
    /// settings. One dictionary per strategy name gathers all its templates, and each distinct
    /// ScriptKey found among them maps to that same dictionary.
    /// </summary>
    private void LoadTemplatesFromFolder()
    {
      Dictionary<ScriptKey, SortedDictionary<string, StrategyTemplateItem>> loaded = new();
      foreach (string strategyName in Core.Instance.Strategies.All.Select(i => i.Name).ToArray())
      {
        IList<SettingItemGroup> templates = Application.Instance.Settings.GetTemplates(TemplateType.Strategy, strategyName);
        SortedDictionary<string, StrategyTemplateItem> namesSet = new();
        foreach (SettingItemGroup templateItem in templates)
        {
          try
          {
            if (templateItem?.Value is not IList<SettingItem> templateCollection)
              continue;

            if (templateCollection.GetItemByName("ScriptKey") is not SettingItemString scriptKeyItem)
              continue;
            ScriptKey scriptKey = ScriptKey.CreateScriptKeyFromString(scriptKeyItem);

            List<SettingItem> templateItems = templateCollection.Where(i => i.Name != "ScriptKey" && i.Name != "Name").ToList();

            // TryAdd keeps the first template when two share a name.
            namesSet.TryAdd(templateItem.Name, new StrategyTemplateItem(templateItem.Name, templateItems));

            if (namesSet.Count > 0)
              loaded.TryAdd(scriptKey, namesSet);
          }
          catch (Exception ex)
          {
            Core.Instance.Loggers.Log(ex);
          }
        }
      }

      // TryAdd merges loaded keys in only where the cache has no entry, so templates already
      // created or restored in memory win over the stored ones.
      lock (syncRoot)
      {
        foreach (KeyValuePair<ScriptKey, SortedDictionary<string, StrategyTemplateItem>> entry in loaded)
          templatesCache.TryAdd(entry.Key, entry.Value);
      }
    }

    #region ICustomizable

    /// <summary>
    /// Writes one "DefaultCache" group holding entries named "Default #0", "Default #1" and so on,
    /// one per key. Each entry has the key as a string and a "DefaultSettings" group that wraps the
    /// stored list.
    /// </summary>
    public IList<SettingItem> Settings
    {
      get
      {
        List<SettingItem> result = new();
        List<SettingItem> defaultsItems = new();

        int counter = 0;
        foreach (KeyValuePair<ScriptKey, IList<SettingItem>> entry in defaultsCache)
        {
          defaultsItems.Add(new SettingItemGroup($"Default #{counter}", new List<SettingItem>
            {
              new SettingItemString("ScriptKey", entry.Key.ToString()),
              new SettingItemGroup("DefaultSettings", entry.Value),
            }));

          counter++;
        }
        result.Add(new SettingItemGroup("DefaultCache", defaultsItems));

        return result;
      }
      // Restores defaults from "DefaultCache" and templates from "TemplatesCache". Entries of the
      // wrong shape are skipped, and each entry has its own try, so one bad entry is logged
      // without stopping the rest.
      set
      {
        IList<SettingItem>? defaultsCollection = value.GetItemByName("DefaultCache")?.Value as IList<SettingItem>;
        if (defaultsCollection != null)
        {
          foreach (SettingItem defaultsItem in defaultsCollection)
          {
            try
            {
              if (defaultsItem?.Value is not IList<SettingItem> keyValue)
                continue;

              if (keyValue.GetItemByName("ScriptKey") is not SettingItemString scriptKeyItem)
                continue;

              if (keyValue.GetItemByName("DefaultSettings")?.Value is not IList<SettingItem> settings)
                continue;

              ScriptKey scriptKey = ScriptKey.CreateScriptKeyFromString(scriptKeyItem);

              // A restored default replaces any default already cached for that key.
              defaultsCache[scriptKey] = settings;
            }
            catch (Exception ex)
            {
              Core.Instance.Loggers.Log(ex);
            }
          }
        }

        IList<SettingItem>? templatesCollection = value.GetItemByName("TemplatesCache")?.Value as IList<SettingItem>;
        if (templatesCollection != null)
        {
          foreach (SettingItem templateItem in templatesCollection)
          {
            try
            {
              if (templateItem?.Value is not IList<SettingItem> keyValue)
                continue;

              if (keyValue.GetItemByName("ScriptKey") is not SettingItemString scriptKeyItem)
                continue;

              if (keyValue.GetItemByName("Templates")?.Value is not IList<SettingItem> templatesCollection_2)
                continue;

              ScriptKey scriptKey = ScriptKey.CreateScriptKeyFromString(scriptKeyItem);

              SortedDictionary<string, StrategyTemplateItem> namesSet = new();
              foreach (SettingItem templateItem_2 in templatesCollection_2)
              {
                if (templateItem_2.Value is not IList<SettingItem> templateValues)
                  continue;

                if (templateValues.GetItemByName("Name") is not SettingItemString nameItem)
                  continue;

                if (templateValues.GetItemByName("Settings")?.Value is not IList<SettingItem> templateSettings)
                  continue;

                // Add throws on a repeated name, and the enclosing catch then logs it and skips
                // that whole script key.
                namesSet.Add((string)nameItem.Value, new StrategyTemplateItem((string)nameItem.Value, templateSettings));
              }

              // Only a non-empty set is stored, and it replaces the key's existing templates
              // wholesale rather than merging with them.
              if(namesSet.Count > 0)
                lock (syncRoot)
                  templatesCache[scriptKey] = namesSet;
            }
            catch (Exception ex)
            {
              Core.Instance.Loggers.Log(ex);
            }
          }

          // Runs only when a "TemplatesCache" group was present.
          SynchronizeTemplateToFolder();
        }
      }
    }

    /// <summary>
    /// Reads the platform store in the same way as LoadTemplatesFromFolder. For every cached key
    /// that the store lacks, it writes all of that key's templates. Keys the store already has are
    /// left untouched even when their template names differ. The writes run synchronously while
    /// holding syncRoot.
    /// </summary>
    private void SynchronizeTemplateToFolder()
    {
      Dictionary<ScriptKey, SortedDictionary<string, StrategyTemplateItem>> scriptsCache = new();
      foreach (string strategyName in Core.Instance.Strategies.All.Select(i => i.Name).ToArray())
      {
        IList<SettingItemGroup> templates = Application.Instance.Settings.GetTemplates(TemplateType.Strategy, strategyName);
        SortedDictionary<string, StrategyTemplateItem> namesSet = new();
        foreach (SettingItemGroup templateItem in templates)
        {
          try
          {
            if (templateItem?.Value is not IList<SettingItem> templateCollection)
              continue;

            if (templateCollection.GetItemByName("ScriptKey") is not SettingItemString scriptKeyItem)
              continue;
            ScriptKey scriptKey = ScriptKey.CreateScriptKeyFromString(scriptKeyItem);

            List<SettingItem> templateItems = templateCollection.Where(i => i.Name != "ScriptKey" && i.Name != "Name").ToList();

            namesSet.TryAdd(templateItem.Name, new StrategyTemplateItem(templateItem.Name, templateItems));

            if (namesSet.Count > 0)
              scriptsCache.TryAdd(scriptKey, namesSet);
          }
          catch (Exception ex)
          {
            Core.Instance.Loggers.Log(ex);
          }
        }
      }

      lock (syncRoot)
      {
        foreach (KeyValuePair<ScriptKey, SortedDictionary<string, StrategyTemplateItem>> entry in templatesCache)
        {
          if (scriptsCache.ContainsKey(entry.Key))
            continue;

          foreach (KeyValuePair<string, StrategyTemplateItem> templateEntry in entry.Value)
            _ = Application.Instance.Settings.CreateTemplate(TemplateType.Strategy, entry.Key.ScriptName, templateEntry.Value.Name, templateEntry.Value.GetSettings());
        }
      }
    }

    #endregion ICustomizable

    #region IDisposable

    /// <summary>
    /// Inner template dictionaries are cleared before the outer one. The default lists themselves
    /// are emptied, including any list a caller passed to SetAsDefault.
    /// </summary>
    void IDisposable.Dispose()
    {
      lock (syncRoot)
      {
        foreach (KeyValuePair<ScriptKey, SortedDictionary<string, StrategyTemplateItem>> entry in templatesCache)
          entry.Value.Clear();

        templatesCache.Clear();
      }

      foreach (KeyValuePair<ScriptKey, IList<SettingItem>> entry in defaultsCache)
        entry.Value.Clear();

      defaultsCache.Clear();
    }

    #endregion IDisposable
  }
}
