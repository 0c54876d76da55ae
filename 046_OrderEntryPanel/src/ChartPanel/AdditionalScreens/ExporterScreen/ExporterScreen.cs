/*
 * Shows a fixed-size dialog that lets the user pick a field separator, a destination time zone and
 * the columns to export for a chart-data exporter, and then writes the export to a file.
 * Initialize creates and subscribes the button and dropdown controllers. Populate must then
 * receive the exporter, fill the dropdowns and build one checkbox row per visible data collector.
 * The dropdown handlers write each selection straight into the exporter, so Export uses whatever
 * was last chosen. The export button asks for a save path through an application command, exports
 * only when a path comes back, and then closes the window.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Text;
using ChartPanel.AdditionalScreens.ExporterScreen.ViewControllers;
using ChartPanel.Export;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Exporting;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace ChartPanel.AdditionalScreens.ExporterScreen
{
    public class ExporterScreen : Plugin
    {
        /// <summary>
        /// Element ids in layoutExportData.html that the view controllers bind to; renaming one
        /// here without changing the template leaves that control unbound.
        /// </summary>
        private const string EXPORT_BUTTON_ID = "export";
        private const string CLOSE_BUTTON_ID = "close";
        private const string LIST_ELEMENT_ID = "checkboxList";
        private const string SEPARATOR_DROPDOWN = "separator";
        private const string TIMEZONE_DROPDOWN = "timezone";

        /// <summary>
        /// Set by Populate from the PARAMETER argument. The click and dropdown handlers use it
        /// without a null check, so they rely on Populate having found an exporter.
        /// </summary>
        private IChartDataGroupExporter groupExporter;
        private ButtonViewController exportFileButton;
        private ButtonViewController closeButton;
        private DropDownViewController separatorDropDownController;
        private DropDownViewController timezoneDropDownController;
        /// <summary>
        /// Keeps every row controller created in Populate so that Dispose can release each one.
        /// </summary>
        private List<ExportElementTemplateController> exportElementsCache;

        private ExporterSeparatorItem defaultSeparator;

        public static PluginInfo GetInfo() => new PluginInfo
        {
            Name = "ExporterScreen",
            Title = "Export to file".Key(),
            TemplateName = "layoutExportData.html",
            FolderName = "ChartPanel",
            WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
            {
                ResizeMode = NativeResizeMode.NoResize,
                WindowDefaultPositionType = NativeWindowDefaultPositionType.Center,
                ShowInTaskbar = true,
                HeaderVisible = true,
                CloseButtonOffsetX = -5
            }
        };

        public override Size DefaultSize => new Size(329, 475);

        /// <summary>
        /// Controllers are built and subscribed here, before Populate gives them items, and each
        /// binds to its element id in the window's browser.
        /// </summary>
        public override void Initialize()
        {
            base.Initialize();

            exportElementsCache = new List<ExportElementTemplateController>();
            defaultSeparator = ExporterSeparatorItem.Comma;

            exportFileButton = new ButtonViewController(Window.Browser, EXPORT_BUTTON_ID);
            exportFileButton.Initialize();
            exportFileButton.Click += ExportFileButton_Click;

            closeButton = new ButtonViewController(Window.Browser, CLOSE_BUTTON_ID);
            closeButton.Initialize();
            closeButton.Click += CloseButton_Click;

            separatorDropDownController = new DropDownViewController(Window.Browser, SEPARATOR_DROPDOWN);
            separatorDropDownController.Initialize();
            separatorDropDownController.ValueChanged += SeparatorDropDownController_ValueChanged;

            timezoneDropDownController = new DropDownViewController(Window.Browser, TIMEZONE_DROPDOWN);
            timezoneDropDownController.Initialize();
            timezoneDropDownController.ValueChanged += TimezoneDropDownController_ValueChanged;
        }

        public override void Populate(PluginParameters args = null)
        {
            base.Populate(args);

            // A missing argument or a value of another type gives null, and the screen then stays
            // unpopulated.
            groupExporter = args?.GetParam("PARAMETER") as IChartDataGroupExporter;

            if (groupExporter == null)
                return;

            // Empties the list container so that the collector rows added below are the only ones
            // shown.
            Window.Browser.UpdateHtml(LIST_ELEMENT_ID, HtmlAction.Clear, string.Empty);

            separatorDropDownController.Items = GetAvailableSeparators().ToList();

            if (separatorDropDownController.Items.Count > 0)
            {
                // Prefers the comma default. The fallback to the first item covers the case where
                // no item's value equals it.
                separatorDropDownController.SelectedItem = separatorDropDownController.Items.FirstOrDefault(c => c.Value.Equals(defaultSeparator))
                    ?? separatorDropDownController.Items.First();
            }

            timezoneDropDownController.Items = GetAvalableTimeZones().ToList();

            if (timezoneDropDownController.Items.Count > 0)
            {
                // The "Current chart" entry is first in the list and its value is the source
                // zone's serialized string, so FirstOrDefault always picks it, even when a system
                // zone serializes to the same string.
                timezoneDropDownController.SelectedItem = timezoneDropDownController.Items.FirstOrDefault(c =>
                    c.Value.Equals(groupExporter.SourceTimezone.TimeZoneInfo.ToSerializedString()));
            }

            foreach (var dataCollector in groupExporter.ChartDataCollectors)
            {
                // Hidden collectors get no row, so their columns cannot be toggled on this screen.
                if (dataCollector.IsHidden)
                    continue;

                var templateController = new ExportElementTemplateController(Window.Browser, dataCollector, LIST_ELEMENT_ID);
                templateController.Initialize();

                exportElementsCache.Add(templateController);
            }
        }

        public override void Localize()
        {
            base.Localize();

            if (exportFileButton != null)
            {
                exportFileButton.Text = "Export file"._().ToUpper();
            }

            if (closeButton != null)
            {
                closeButton.Text = "Close"._().ToUpper();
            }
        }

        /// <summary>
        /// Each null check lets Dispose run even if Initialize or Populate never assigned that
        /// field. Handlers are detached before each controller is disposed.
        /// </summary>
        public override void Dispose()
        {
            base.Dispose();

            if (exportFileButton != null)
            {
                exportFileButton.Click -= ExportFileButton_Click;
                exportFileButton.Dispose();
            }

            if (closeButton != null)
            {
                closeButton.Click -= CloseButton_Click;

                closeButton.Dispose();
            }

            if (separatorDropDownController != null)
            {
                separatorDropDownController.ValueChanged -= SeparatorDropDownController_ValueChanged;
                separatorDropDownController.Dispose();
            }

            if (timezoneDropDownController != null)
            {
                timezoneDropDownController.ValueChanged -= TimezoneDropDownController_ValueChanged;
                timezoneDropDownController.Dispose();
            }

            if (exportElementsCache != null)
            {
                foreach (var element in exportElementsCache)
                {
                    element.Dispose();
                }

                exportElementsCache.Clear();
            }
        }

        /// <summary>
        /// Builds a save-dialog filter from the exporter's allowed services, asks the application
        /// for a file path, and exports to that path if one was returned.
        /// </summary>
        private void ExportFileButton_Click(object sender, EventArgs e)
        {
            var builder = new StringBuilder();

            foreach (var exporter in groupExporter.AllowedExportServices)
            {
                // With two services whose ExtensionWithComment values are "A" and "B", the builder
                // holds "A|B|", and the Trim below turns it into "A|B". With no services the
                // filter is empty.
                builder.Append($"{exporter.ExtensionWithComment}|");
            }

            var filePath = string.Empty;

            // The callback only stores the chosen path. The check below reads filePath once
            // SendCommand returns, so an export happens only if the callback ran before then.
            Application.Instance.SendCommand(new ApplicationCommandSaveFile()
            {
                FileName = groupExporter.DefaultFileName,
                Filter = builder.ToString().Trim('|'),
                Callback = str => { filePath = str; }
            });

            if (!string.IsNullOrEmpty(filePath))
            {
                groupExporter.Export(filePath);
            }

            // Closes the window whether or not a path came back, so cancelling the dialog also
            // dismisses this screen.
            Window.Close();
        }

        private void CloseButton_Click(object sender, EventArgs e)
        {
            Window.Close();
        }

        private void SeparatorDropDownController_ValueChanged(ViewController viewController)
        {
            // Every item comes from GetAvailableSeparators, so the value always casts to
            // ExporterSeparatorItem.
            groupExporter.SeparatorItem = separatorDropDownController.SelectedItem.Value as ExporterSeparatorItem;
        }

        private void TimezoneDropDownController_ValueChanged(ViewController viewController)
        {
            // Rebuilds the chosen zone from the serialized string stored as the item's value and
            // hands it to the exporter as its destination zone.
            groupExporter.DestinationTimezone = new TradingPlatform.BusinessLayer.TimeZone(TimeZoneType.SourceTimeZone,
                                TimeZoneInfo.FromSerializedString(timezoneDropDownController.SelectedItem.Value.ToString()));
        }

        /// <summary>
        /// Yields the four supported separators in a fixed order. Each label is FormattedName and
        /// each value is the separator object itself, so the change handler can cast it back.
        /// </summary>
        private IEnumerable<ComboItem> GetAvailableSeparators()
        {
            var separators = new List<ExporterSeparatorItem>()
            {
                ExporterSeparatorItem.Comma,
                ExporterSeparatorItem.Semicolon,
                ExporterSeparatorItem.Tab,
                ExporterSeparatorItem.Whitespace
            };

            foreach (var separator in separators)
            {
                yield return new ComboItem(separator.FormattedName, separator);
            }
        }

        private IEnumerable<ComboItem> GetAvalableTimeZones()
        {
            // Reads groupExporter, so it must run after Populate has set it. The chart's own zone
            // comes first so that it heads the list and is the default match.
            var zones = new List<ComboItem>()
            {
                new ComboItem("Current chart", groupExporter.SourceTimezone.TimeZoneInfo.ToSerializedString())
            };

            // Wraps each system zone in the platform TimeZone to get its short name and city
            // label. The value is the serialized zone string that the change handler turns back
            // into a TimeZoneInfo.
            zones.AddRange(TimeZoneInfo.GetSystemTimeZones()
                    .Select(t => new TradingPlatform.BusinessLayer.TimeZone(TimeZoneType.SourceTimeZone, t))
                    .Select(t => new ComboItem(t.ShortName + // the core's ShortName is the zone's property
                         TradingPlatform.BusinessLayer.TimeZone.Cities(t), t.TimeZoneInfo.ToSerializedString()))
                    .ToList());

            return zones;
        }
    }



}
