using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// The templates and the default settings of chart objects, by group (the kind of object). Names come from
    /// <see cref="AskName"/> (the window that asks the user; where none is set, a new template is named
    /// "Template N" and a rename keeps the name).
    /// </summary>
    public class ChartObjectTemplatesStore : IDrawingTemplates
    {
        private readonly List<DrawingTemplate> templates = new List<DrawingTemplate>();
        private readonly Dictionary<string, IList<SettingItem>> defaults = new Dictionary<string, IList<SettingItem>>();

        /// <summary>Asks a name for a template (the current name or a proposal in, null when cancelled).</summary>
        public Func<string, string> AskName { get; set; }

        public DrawingTemplate[] GetTemplates(string group)
        {
            lock (this.templates)
                return this.templates.Where(t => t.Group == group).ToArray();
        }

        /// <summary>Keeps a copy of the object's settings under a new name; null when the name was refused.</summary>
        public DrawingTemplate SaveAsTemplate(string group, ICustomizable obj)
        {
            if (obj == null)
                return null;
            string proposal = "Template " + (this.GetTemplates(group).Length + 1);
            string name = this.AskName != null ? this.AskName(proposal) : proposal;
            if (string.IsNullOrEmpty(name))
                return null;
            var template = new DrawingTemplate(name, group, CopySettings(obj.Settings));
            lock (this.templates)
                this.templates.Add(template);
            return template;
        }

        public void ApplyTemplate(IChartObjectTemplate template, ICustomizable obj)
        {
            if (template == null || obj == null)
                return;
            obj.Settings = CopySettings(template.Settings);
        }

        public void RenameTemplate(IChartObjectTemplate template)
        {
            if (template == null || this.AskName == null)
                return;
            string name = this.AskName(template.Name);
            if (!string.IsNullOrEmpty(name))
                template.Name = name;
        }

        public void DeleteTemplate(IChartObjectTemplate template)
        {
            lock (this.templates)
                this.templates.RemoveAll(t => ReferenceEquals(t, template));
        }

        /// <summary>The object's settings become the default of its group.</summary>
        public void SetDefault(string group, ICustomizable obj)
        {
            if (obj == null)
                return;
            lock (this.defaults)
                this.defaults[group] = CopySettings(obj.Settings);
        }

        /// <summary>The default settings of the group (a copy), or null where none were set.</summary>
        public IList<SettingItem> GetDefault(string group)
        {
            lock (this.defaults)
                return this.defaults.TryGetValue(group, out var settings) ? CopySettings(settings) : null;
        }

        private static IList<SettingItem> CopySettings(IList<SettingItem> settings)
            => settings?.Select(s => s.GetCopy()).ToList() ?? new List<SettingItem>();
    }
}
