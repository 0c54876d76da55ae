namespace 난
{
    using System.Collections.Generic;
    using System.Linq;
    using System.Threading;
    using 너;
    using 냣;
    using Plugins.GroupTabItems;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.PresentationLayer.Plugins;

    /// <summary>
    /// Manages chart templates with settings persistence for Chart type.
    /// </summary>
    abstract class GroupTemplateManager : TemplateManagerBase
    {
        /// <summary>
        /// Each subclass gives one settings group, and every operation here works only on it.
        /// </summary>
        protected abstract string GroupName { get; }

        /// <summary>
        /// All subclasses share the Chart template type and differ only by group.
        /// </summary>
        public GroupTemplateManager() : base(TemplateType.Chart)
        {
        }

        /// <summary>
        /// The argument is ignored; the result always comes from GroupName.
        /// </summary>
        internal TemplateMenuItem[] GetTemplates(ISaveAsTemplate a)
        {
            return base.GetTemplates(GroupName);
        }

        /// <summary>
        /// Stores the default settings of the object as the default for this group.
        /// </summary>
        /// <param name="source">The object providing the settings.</param>
        internal void SetAsDefault(ISaveAsTemplate source)
        {
            // Stores the source's DefaultSetting list, not its current settings.
            SetAsDefault(GroupName, source.DefaultSetting);
        }

        /// <summary>
        /// Shows the save as template dialog for this group.
        /// </summary>
        /// <param name="source">The object providing the settings.</param>
        internal void ShowSaveAsTemplateDialog(ISaveAsTemplate source)
        {
            ShowSaveAsTemplateDialog(GroupName, source.DefaultSetting);
        }

        /// <summary>
        /// Loads chart templates from the application settings asynchronously.
        /// </summary>
        /// <param name="cancellationToken">Cancellation token.</param>
        protected override void LoadTemplates(CancellationToken cancellationToken)
        {
            // Only one group is loaded; the loop checks cancellation before each group.
            string[] pernames = new[]
            {
                GroupName
            };
            foreach (var perker in pernames)
            {
                if (cancellationToken.IsCancellationRequested)
                    break;
                base.LoadGroupTemplates(perker, cancellationToken);
            }
        }

        internal override void ApplySettings(ICustomizable target, IList<SettingItem> settings, global::TradingPlatform.PresentationLayer.Renderers.Chart.Chart chart = null)
        {
            base.ApplySettings(target, settings, chart);
        }

        internal IList<SettingItem> GetDefaultSettings()
        {
            return Application.Instance.Settings.GetDefaultSettings(this.templateType, this.GroupName);
        }
    }
}
