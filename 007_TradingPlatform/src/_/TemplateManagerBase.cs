/*
 * Keeps an in-memory cache of templates for one TemplateType, keyed first by group name and then
 * by template name, and mirrors every change into Application.Instance.Settings. A derived
 * LoadTemplates, run on a background task by TryLoadTemplates, fills the cache through
 * LoadGroupTemplates. AddTemplate, RemoveTemplate, ReplaceTemplate and SetAsDefault update the
 * cache at once, then persist on a background task and show a notification under
 * NotificationHeader. The rename and save dialogs are opened by sending
 * ApplicationCommandOpenPlugin with callbacks that lead back into these methods. GetTemplates
 * returns a name-sorted copy, which is empty until a load or an add has filled the group.
 */
using 냣;
using 난;
using Plugins.GroupTabItems;

namespace 너
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Threading;
    using System.Threading.Tasks;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Chart;
    using TradingPlatform.BusinessLayer.Utils;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Renderers.Chart;
    using L = g.qf;

    /// <summary>
    /// Provides base functionality for managing chart templates with settings persistence.
    /// </summary>
    internal abstract class TemplateManagerBase
    {
        private const string DefaultTemplateName = "Default";
        /// <summary>
        /// Replaced on each load; the previous source is cancelled first, so only the newest load
        /// keeps running its loop.
        /// </summary>
        private CancellationTokenSource loadingCancellation;
        /// <summary>
        /// Starts true and is cleared when a load task begins, so later calls to TryLoadTemplates
        /// without force do nothing.
        /// </summary>
        private bool loadingRequired;
        protected abstract void LoadTemplates(CancellationToken cancellationToken);

        /// <summary>
        /// Gets or sets the maximum number of templates that can be loaded.
        /// </summary>
        public int MaxTemplatesCount { get; private set; }

        /// <summary>
        /// Gets the notification header for this template manager.
        /// </summary>
        protected virtual string NotificationHeader => string.Empty;

        /// <summary>
        /// Gets the dictionary of loaded templates grouped by group name.
        /// </summary>
        protected readonly IDictionary<string, IDictionary<string, TemplateMenuItem>> templatesByGroup;

        /// <summary>
        /// Gets the template type managed by this manager.
        /// </summary>
        protected TemplateType templateType;
        /// <summary>
        /// Names the rename and save dialogs refuse; the same list object is passed to the dialogs,
        /// so ShowSaveAsTemplateDialog refills it in place instead of replacing it.
        /// </summary>
        protected readonly List<string> excludedNames = new List<string>() { L.냀() };

        /// <summary>
        /// Initializes a new instance of the <see cref="TemplateManagerBase"/> class.
        /// </summary>
        /// <param name="tp">The template type to manage.</param>
        public TemplateManagerBase(TemplateType tp)
        {
            this.templatesByGroup = new Dictionary<string, IDictionary<string, TemplateMenuItem>>();
            this.templateType = tp;
            this.loadingRequired = true;

            // LoadGroupTemplates stops at this index, so at most 50 templates per group come from
            // settings; the save dialog also receives this value.
            this.MaxTemplatesCount = 50;
        }

        /// <summary>
        /// Tries to load templates asynchronously.
        /// </summary>
        /// <param name="force">Force reload even if already loaded.</param>
        internal void TryLoadTemplates(bool force = false)
        {
            // Skips the load once a load has started, unless the caller forces a reload.
            if (!this.loadingRequired && !force)
                return;

            // Cancels any load still running before the new token is made, so a superseded load
            // breaks out at its next cancellation check.
            this.ResetCancellation();

            // Copied into a local so the task keeps its own token even after a later
            // ResetCancellation replaces the field.
            var cancellationToken = loadingCancellation.Token;
            // The token is also passed to StartNew, so if it is cancelled before the task starts,
            // the body never runs and loadingRequired stays true.
            Task.Factory.StartNew(() =>
            {
                try
                {
                    // Cleared before loading rather than after, so a load that throws still counts
                    // as done and only a forced call retries it.
                    loadingRequired = false;
                    LoadTemplates(cancellationToken);
                }
                catch (Exception ex)
                {
                    // Exceptions are logged and not rethrown; the cache keeps whatever entries
                    // were added before the failure.
                    Core.Instance.Loggers.Log(ex, L.냯낛());
                }
            }, cancellationToken);
        }

        internal void ResetCancellation()
        {
            // The null-conditional covers the first call, when no source exists yet.
            loadingCancellation?.Cancel();
            loadingCancellation = new CancellationTokenSource();
        }

        /// <summary>
        /// Loads templates for a specific group.
        /// </summary>
        /// <param name="groupName">The group name.</param>
        /// <param name="cancellationToken">Cancellation token.</param>
        protected void LoadGroupTemplates(string groupName, CancellationToken cancellationToken)
        {
            var groups = Application.Instance.Settings.GetTemplates(this.templateType, groupName);
            // With no stored templates the method returns before touching the cache, so an
            // existing entry for this group is kept as it was.
            if (groups.Count == 0) return;

            // An existing group dictionary is cleared and reused, so only its contents change; a
            // new group gets a plain Dictionary, and GetTemplates sorts it on read.
            if (!templatesByGroup.TryGetValue(groupName, out var templates))
                templatesByGroup[groupName] = (templates = new Dictionary<string, TemplateMenuItem>());
            else
                templates.Clear();

            for (int i = 0; i < groups.Count; i++)
            {
                // With 60 stored templates, indices 0 to 49 are loaded and the rest are ignored; a
                // cancellation leaves the group partly filled.
                if (cancellationToken.IsCancellationRequested || i >= MaxTemplatesCount)
                    break;

                SettingItemGroup group = groups[i];
                // Groups whose value is not a settings list are skipped; a repeated name
                // overwrites the earlier entry.
                if (group.Value is IList<SettingItem> settings)
                    templates[group.Name] = new TemplateMenuItem(group.Name, groupName, settings);
            }
        }

        /// <summary>
        /// Adds a template to the collection and creates it in the application.
        /// </summary>
        /// <param name="template">The template to add.</param>
        internal void AddTemplate(TemplateMenuItem template)
        {
            // A group first created here uses a SortedDictionary; an existing template with the
            // same name is overwritten in the cache.
            if (!templatesByGroup.TryGetValue(template.Group, out var groups))
                templatesByGroup[template.Group] = (groups = new SortedDictionary<string, TemplateMenuItem>());

            groups[template.Name] = template;

            // The cache is already updated whatever CreateTemplate returns; the notification
            // appears only when it reports success.
            Task.Factory.StartNew(() =>
            {
                if (Application.Instance.Settings.CreateTemplate(this.templateType, template.Group, template.Name, template.Settings))
                {
                    Application.Instance.Notifications.ShowNotification(this.NotificationHeader, L.냯냫(),
                        L.냯넀());
                }
            });
        }

        /// <summary>
        /// Applies the settings of a template to a customizable object.
        /// </summary>
        /// <param name="template">The chart object template to apply.</param>
        /// <param name="target">The customizable object receiving the settings.</param>
        /// <param name="chart">The chart instance.</param>
        internal void ApplyTemplate(IChartObjectTemplate template, ICustomizable target, Chart chart = null)
        {
            // Does nothing for a null template, a null target or a target with no settings.
            if (template == null || target?.Settings == null) return;

            var set = template.Settings;
            // For targets that expose default settings, only template settings whose names also
            // exist in those defaults are applied.
            if (target is ISetAsDefault customizable)
            {
                var dequeue = new SettingsHolder(customizable.DefaultSetting);
                var settingsHolder = new SettingsHolder(set);
                foreach (var item in template.Settings)
                {
                    // Removes from the separate holder rather than from the collection being
                    // enumerated. Example: template settings A, B, C and defaults A, C leave A and
                    // C.
                    if (!dequeue.ContainsKey(item.Name))
                        settingsHolder.Remove(item.Name);
                }

                set = settingsHolder.Values.ToArray();
            }

            ApplySettings(target, set, chart);
        }

        /// <summary>
        /// The base version replaces the target's settings wholesale; overrides can use the chart
        /// argument.
        /// </summary>
        internal virtual void ApplySettings(ICustomizable target, IList<SettingItem> settings, Chart chart = null)
        {
            target.Settings = settings;
        }

        /// <summary>
        /// Shows the rename template dialog.
        /// </summary>
        /// <param name="template">The chart object template to rename.</param>
        internal void RenameTemplate(IChartObjectTemplate template)
        {
            // The callback replaces the old name with the entered one, keeping the same group and
            // settings; the marker comes from this manager's hash code.
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
            {
                Name = L.낦(),
                Marker = this.GetHashCode().ToString(),
                Parameters = new PluginParameters(L.낽(), new Renamable
                    {
                        AllowEmptyName = false,
                        Name = template.Name,
                        ExcludeNames = this.excludedNames
                    })
                    .Add(L.냵(), loc._(L.낒냙(), null, L.낒넅()))
                    .Add(L.냇(), loc._(L.냺(), null, L.낒넅()))
                    .Add(L.낒냑(), new Action<IRenamable>(renamable =>
                    {
                        this.ReplaceTemplate(template.Name, new TemplateMenuItem(renamable.Name, template.Group, template.Settings));
                    }))
            });
        }

        /// <summary>
        /// Removes a template and deletes it from the application settings.
        /// </summary>
        /// <param name="template">The template to remove.</param>
        internal void RemoveTemplate(IChartObjectTemplate template)
        {
            // For an unknown group nothing is removed from the cache or from settings.
            if (!this.templatesByGroup.TryGetValue(template.Group, out var dictionary))
                return;

            dictionary.Remove(template.Name);
            // An emptied group is dropped, so GetTemplates returns an empty array and the next
            // AddTemplate makes a new dictionary.
            if (dictionary.Count == 0)
                this.templatesByGroup.Remove(template.Group);

            Task.Factory.StartNew(() =>
            {
                // Notifies only when the settings store reports that it removed the template.
                if (Application.Instance.Settings.RemoveTemplate(this.templateType, template.Group, template.Name))
                {
                    Application.Instance.Notifications.ShowNotification(this.NotificationHeader, L.냯냹(),
                        L.냯넀());
                }
            });
        }

        /// <summary>
        /// Shows the save as template dialog.
        /// </summary>
        /// <param name="group">The group name.</param>
        /// <param name="chartSettings">The chart settings to save.</param>
        protected void ShowSaveAsTemplateDialog(string group, IList<SettingItem> chartSettings)
        {
            // Clearing in place also empties the list that RenameTemplate passes to its dialog, so
            // that dialog sees the names added next.
            this.excludedNames.Clear();
            // A group already in the cache opens a dialog that receives its names, the limit and
            // add and remove callbacks; otherwise a naming dialog creates the first template.
            if (this.templatesByGroup.TryGetValue(group, out var dictionary))
            {
                this.excludedNames.AddRange(dictionary.Keys);
                Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
                {
                    Name = L.낒나(),
                    Marker = this.GetHashCode().ToString(),
                    Parameters = new PluginParameters()
                        .Add(L.냵(), loc._(L.낒냙(), null, L.낒넅()))
                        .Add(L.낒넍(), dictionary.Keys.ToList())
                        .Add(L.낒냅(), this.MaxTemplatesCount)
                        .Add(L.낒낞(), excludedNames)
                        .Add(L.낒낮(), L.낭낿())
                        .Add(L.낭낒(), new Action<string>(name => this.AddTemplate(new TemplateMenuItem(name, group, chartSettings))))
                        .Add(L.낭낭(), new Action<string>(name => this.RemoveTemplate(new TemplateMenuItem(name, group, chartSettings))))
                });
            }
            else
            {
                // The first template of a new group is named through the rename dialog, and its
                // callback adds the template under the entered name.
                Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
                {
                    Name = L.낦(),
                    Marker = this.GetHashCode().ToString(),
                    Parameters = new PluginParameters(L.낽(), new Renamable
                        {
                            AllowEmptyName = false,
                            Name = L.낭낿(),
                            ExcludeNames = this.excludedNames
                        })
                        .Add(L.냵(), loc._(L.낒냙(), null, L.낒넅()))
                        .Add(L.냇(), loc._(L.냺(), null, L.낒넅()))
                        .Add(L.낒냑(), new Action<IRenamable>(renamable => this.AddTemplate(new TemplateMenuItem(renamable.Name, group, chartSettings))))
                });
            }
        }

        /// <summary>
        /// The notification is shown after the settings call with no check of its outcome.
        /// </summary>
        protected void SetAsDefault(string template, IList<SettingItem> items)
        {
            Task.Factory.StartNew(() =>
            {
                Application.Instance.Settings.SetSettingsAsDefault(this.templateType, template, items);
                Application.Instance.Notifications.ShowNotification(this.NotificationHeader, L.냯넉(), L.냯넀());
            });
        }

        /// <summary>
        /// Works only for a group already in the cache. Removing first and then setting means that
        /// an unchanged name still leaves one entry.
        /// </summary>
        protected void ReplaceTemplate(string template, TemplateMenuItem replacement)
        {
            if (!this.templatesByGroup.TryGetValue(replacement.Group, out var dictionary))
                return;

            dictionary.Remove(template);
            dictionary[replacement.Name] = replacement;
            Task.Factory.StartNew(() =>
            {
                // Persists as delete then create; the notification depends only on the create
                // succeeding.
                Application.Instance.Settings.RemoveTemplate(this.templateType, replacement.Group, template);
                if (Application.Instance.Settings.CreateTemplate(this.templateType, replacement.Group, replacement.Name, replacement.Settings))
                {
                    Application.Instance.Notifications.ShowNotification(this.NotificationHeader, L.냯낥(), L.냯넀());
                }
            });
        }

        /// <summary>
        /// Gets all templates for a specific group sorted by name.
        /// </summary>
        /// <param name="groupName">The group name.</param>
        /// <returns>An array of templates sorted by name.</returns>
        protected TemplateMenuItem[] GetTemplates(string groupName)
        {
            // An unknown group yields an empty array rather than null.
            if (!this.templatesByGroup.TryGetValue(groupName, out var dictionary))
            {
                return Array.Empty<TemplateMenuItem>();
            }

            // Zero or one template needs no sorting.
            if (dictionary.Count <= 1)
                return dictionary.Values.ToArray();

            List<TemplateMenuItem> templates = dictionary.Values.ToList();
            DotNetNaturalSortComparer dotNetNaturalSortComparer =
                new DotNetNaturalSortComparer(StringComparison.InvariantCultureIgnoreCase);
            // Sorts on Name with DotNetNaturalSortComparer using invariant-culture,
            // case-insensitive comparison, whatever the order of the group's dictionary.
            templates.Sort((a, b) => dotNetNaturalSortComparer.Compare(a.Name, b.Name));
            return templates.ToArray();
        }

    }
}
