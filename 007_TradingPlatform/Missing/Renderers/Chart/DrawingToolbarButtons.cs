// Chart centre: the drawing-settings toolbar's buttons, which ChartDrawingSettingsToolbarRenderer builds
// from the selected drawing's context settings and no file of the repository defines; written from the toolbar's
// calls: colour buttons (a colour, a pair's two colours; a line's colour is src's LineOptionsColorItem) show their colour and open the drawing's
// settings; an action button runs its action; a boolean button toggles its setting (drawn active while on); a line's
// width and style and a selector list their values in the toolbar's popup; the clone, copy and lock buttons run the
// chart's clone-mode, copy and lock commands; the template button opens a menu with the drawing's settings; the
// preset button saves the drawing's settings as the defaults of its kind.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ChartTools;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Drawings;
using TradingPlatform.PresentationLayer.Renderers.Chart.Extensions;
using TradingPlatform.PresentationLayer.Renderers.Chart.ToolbarToolTypes;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>A button with an on/off state: drawn with the accent fill while on.</summary>
    internal interface IStateToolButton
    {
        bool State { get; }
    }

    /// <summary>Runs a command of the toolbar's chart.</summary>
    internal static class ToolbarCommands
    {
        public static void Run(ChartDrawingSettingsToolbarRenderer renderer, IChartCommand command)
        {
            if (renderer?.Chart?.CommandProcessor != null && command != null)
                renderer.Chart.CommandProcessor.ExecuteCommand(command);
        }

        /// <summary>Sets a context setting of the active drawing, undoably (as the setting buttons do).</summary>
        public static void SetValue(ChartDrawingSettingsToolbarRenderer renderer, string name, object value)
        {
            DataCacheTool tool = renderer?.ActiveToolView?.dataCacheTool;
            if (tool == null)
                return;
            IList<SettingItem> settings = tool.ContextSettings;
            settings.UpdateItemValue(name, value);
            Run(renderer, new SetDrawingContextSettingsChartCommand(tool.GetRelatedCollection(renderer.Chart), tool, settings));
        }

        /// <summary>A colour bar under a button.</summary>
        public static void DrawSwatch(Graphics gr, Rectangle rect, Color color, int left, int width)
        {
            if (color.IsEmpty)
                return;
            using var brush = new SolidBrush(color);
            gr.FillRectangle(brush, left, rect.Bottom - 5, width, 3);
        }
    }

    /// <summary>A button of a colour setting.</summary>
    internal abstract class ColorSettingToolButton : SettingToolButton
    {
        protected ColorSettingToolButton(SettingItem item)
        {
            this.settingItem = item;
            this.DefaultText = item?.Text ?? item?.Name ?? string.Empty;
        }

        protected abstract Color Color { get; }

        protected override string TooltipKey => this.settingItem?.Text ?? string.Empty;

        public override Rectangle Draw(Graphics gr, Point location, bool isHovered)
        {
            var rect = base.Draw(gr, location, isHovered);
            ToolbarCommands.DrawSwatch(gr, rect, this.Color, rect.X + 3, rect.Width - 6);
            return rect;
        }

        /// <summary>The colour is picked in the drawing's settings.</summary>
        public override void ProcessAction() => ToolbarCommands.Run(this.Renderer, new ShowSelectedDrawingSettingsChartCommand(this.Renderer.Chart, this.ToolView));
    }

    internal sealed class ColorToolButton : ColorSettingToolButton
    {
        public ColorToolButton(SettingItemColor item) : base(item) { }

        protected override Color Color => this.SettingItem?.Value is Color color ? color : Color.Empty;
    }

    internal sealed class PairColorFirstToolButton : ColorSettingToolButton
    {
        public PairColorFirstToolButton(SettingItemPairColor item) : base(item) => this.GroupButtonSortIndex = 0;

        protected override Color Color => (this.SettingItem?.Value as PairColor)?.Color1 ?? Color.Empty;
    }

    internal sealed class PairColorSecondToolButton : ColorSettingToolButton
    {
        public PairColorSecondToolButton(SettingItemPairColor item) : base(item) => this.GroupButtonSortIndex = 1;

        protected override Color Color => (this.SettingItem?.Value as PairColor)?.Color2 ?? Color.Empty;
    }

    /// <summary>Runs the setting's action on the drawing.</summary>
    internal sealed class ActionToolButton : SettingToolButton
    {
        public ActionToolButton(SettingItemAction item)
        {
            this.settingItem = item;
            this.DefaultText = item?.LabelText ?? item?.Text ?? string.Empty;
        }

        public override void ProcessAction() => (this.SettingItem?.Value as SettingItemActionDelegate)?.Invoke(this.ToolView?.dataCacheTool);
    }

    /// <summary>Toggles a boolean setting.</summary>
    internal sealed class BooleanToolButton : SettingToolButton, IStateToolButton
    {
        public BooleanToolButton(SettingItem item)
        {
            this.settingItem = item;
            this.DefaultText = item?.Text ?? item?.Name ?? string.Empty;
        }

        public string Image { get; set; }

        public string ActiveStateImage { get; set; }

        public bool State => this.SettingItem?.Value is bool on && on;

        protected override string DefaultImage => this.State && !string.IsNullOrEmpty(this.ActiveStateImage) ? this.ActiveStateImage : this.Image;

        protected override string TooltipKey => this.settingItem?.Text ?? string.Empty;

        public override void ProcessAction() => this.UpdateSettingValue(this.SettingItem.Name, !this.State);
    }

    /// <summary>A drop-down of the values of one setting; a picked value is set on the drawing.</summary>
    internal abstract class SettingDropDownToolButton : DropDownToolButton
    {
        protected SettingItem Setting;

        protected SettingDropDownToolButton(SettingItem item)
        {
            this.Setting = item;
            this.SortIndex = item?.SortIndex ?? 0;
        }

        public override bool IsVisible => this.Setting != null && this.Setting.IsVisualizationAllowed && this.Setting.Visible;

        protected override string TooltipKey => this.Setting?.Text ?? string.Empty;

        public override void Update(IList<SettingItem> settings)
        {
            var setting = settings.GetItemByName(this.Setting?.Name);
            if (setting != null)
                this.Setting = setting;
        }
    }

    internal sealed class LineWidthToolButton : SettingDropDownToolButton
    {
        public LineWidthToolButton(SettingItemLineOptions item) : base(item) => this.GroupButtonSortIndex = 1;

        private LineOptions Options => this.Setting?.Value as LineOptions;

        protected override string DefaultText => (this.Options?.Width ?? 1) + "px";

        protected override object CurrentValue => this.Options?.Width;

        public override IEnumerable<ToolbarMenuOption> GetOptions() => Enumerable.Range(1, 5).Select(w => new ToolbarMenuOption(w + "px", w));

        public override void SelectValue(object value)
        {
            if (this.Options?.Clone() is LineOptions options && value is int width)
            {
                options.Width = width;
                ToolbarCommands.SetValue(this.Renderer, this.Setting.Name, options);
            }
        }
    }

    internal sealed class LineStyleToolButton : SettingDropDownToolButton
    {
        public LineStyleToolButton(SettingItemLineOptions item) : base(item) => this.GroupButtonSortIndex = 2;

        private LineOptions Options => this.Setting?.Value as LineOptions;

        protected override string DefaultText => (this.Options?.LineStyle ?? LineStyle.Solid).ToString();

        protected override object CurrentValue => this.Options?.LineStyle;

        public override IEnumerable<ToolbarMenuOption> GetOptions()
        {
            var excluded = (this.Setting as SettingItemLineOptions)?.ExcludedStyles ?? Array.Empty<LineStyle>();
            return Enum.GetValues(typeof(LineStyle)).Cast<LineStyle>().Distinct().Where(s => !excluded.Contains(s)).Select(s => new ToolbarMenuOption(s.ToString(), s));
        }

        public override void SelectValue(object value)
        {
            if (this.Options?.Clone() is LineOptions options && value is LineStyle style)
            {
                options.LineStyle = style;
                ToolbarCommands.SetValue(this.Renderer, this.Setting.Name, options);
            }
        }
    }

    internal sealed class SelectorToolButton : SettingDropDownToolButton
    {
        public SelectorToolButton(SettingItemSelectorLocalized item) : base(item) { }

        private SettingItemSelectorLocalized Selector => this.Setting as SettingItemSelectorLocalized;

        protected override string DefaultText => (this.Selector?.Value as SelectItem)?.Text ?? this.Setting?.Text ?? string.Empty;

        protected override object CurrentValue => (this.Selector?.Value as SelectItem)?.Value;

        public override IEnumerable<ToolbarMenuOption> GetOptions()
            => (this.Selector?.Items ?? new List<SelectItem>()).Select(i => new ToolbarMenuOption(i.Text, i.Value));

        public override void SelectValue(object value)
        {
            var item = this.Selector?.Items.FirstOrDefault(i => Equals(i.Value, value));
            if (item != null)
                ToolbarCommands.SetValue(this.Renderer, this.Setting.Name, item);
        }
    }

    /// <summary>A button whose click opens a context menu (beside the toolbar) instead of the inline popup.</summary>
    internal abstract class MenuToolButton : DropDownToolButton
    {
        public abstract NativeContextMenu CreateContextMenu();

        public override IEnumerable<ToolbarMenuOption> GetOptions() => Enumerable.Empty<ToolbarMenuOption>();

        protected override object CurrentValue => null;

        public override void SelectValue(object value)
        {
        }
    }

    /// <summary>The drawing's template menu: its settings (where its look is saved and applied).</summary>
    internal sealed class TemplateToolButton : MenuToolButton
    {
        private readonly Chart chart;

        public TemplateToolButton(Chart chart)
        {
            this.chart = chart;
            this.DefaultText = loc._("Template");
        }

        public override NativeContextMenu CreateContextMenu()
            => new NativeContextMenu(new ShowSelectedDrawingSettingsChartCommand(this.chart, this.ToolView).ToNativeMenuItem(this.chart.CommandProcessor));
    }

    internal sealed class CloneToolButton : ToolButton, IStateToolButton
    {
        public CloneToolButton() => this.DefaultText = loc._("Clone");

        public bool State => this.Renderer?.Chart?.ToolsRenderer?.CloneMode == true;

        public override void ProcessAction() => ToolbarCommands.Run(this.Renderer, new ToggleCloneDrawingChartCommand(this.Renderer.Chart));
    }

    /// <summary>Saves the drawing's settings as the defaults of its kind.</summary>
    internal sealed class SaveAsPresetToolButton : ToolButton
    {
        public SaveAsPresetToolButton() => this.DefaultText = loc._("Save as default");

        public override void ProcessAction()
        {
            DataCacheTool tool = this.ToolView?.dataCacheTool;
            // kept under the drawing's name, where a new drawing of its kind reads its defaults (Chart.WindowsAndNavigation)
            if (tool != null)
                Application.Instance.Settings.SetSettingsAsDefault(TemplateType.Template, tool.Name, tool.Settings);
        }
    }

    internal sealed class CopyToolButton : ToolButton
    {
        public CopyToolButton() => this.DefaultText = loc._("Copy");

        public override void ProcessAction() => ToolbarCommands.Run(this.Renderer, new CopyDrawingsChartCommand(this.Renderer.Chart, CopyDrawingsScope.Selected));
    }

    internal sealed class LockToolButton : ToolButton, IStateToolButton
    {
        public LockToolButton() => this.DefaultText = loc._("Lock");

        public bool State => this.ToolView?.Locked == true;

        public override void ProcessAction() => ToolbarCommands.Run(this.Renderer, new LockSelectedDrawingsChartCommand(this.Renderer.Chart));
    }
}
