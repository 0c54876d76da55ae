/*
 * A popup plugin lets the user choose which table columns to export, a separator and a target time
 * zone, then writes the data through one of the platform's exporters. Initialize builds the
 * buttons and drop-downs, and Populate then receives the ExporterData and creates one column
 * controller per column. The drop-down handlers keep selectedSeparator and selectedTimeZone
 * current. The export click copies only the visible columns, asks for a save path, picks the
 * exporter by file extension and sends the export command. Dispose unsubscribes every handler that
 * Initialize and AddExporterColumnViewController attached.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Drawing;
using System.IO;
using System.Text;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Exporting;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace ExportScreenPlugin
{
	public sealed class ExportScreenPlugin : Plugin
    {
        //plugin properties names
        private const string ID_CHECKBOX_LIST = "checkboxList";

        private ButtonViewController exportButton;
        private ButtonViewController closeButton;
        private CheckBoxViewController checkAllCheckbox;
        private DropDownViewController separatorDropDownController;
        private DropDownViewController timezoneDropDownController;
        /// <summary>
        /// Set only by Populate, and only when the parameters carry an ExporterData; the export
        /// handler reads its columns, rows and panel name.
        /// </summary>
        private ExporterData exporterData;
        /// <summary>
        /// Every column controller created by AddExporterColumnViewController is kept here, so the
        /// check-all, enable and dispose logic can reach it.
        /// </summary>
        private List<ExporterColumnTemplateViewController> columnViewControllers;
        /// <summary>
        /// Filled by Populate from the platform's exporter list; it is used both to build the
        /// save-dialog filter and to resolve the exporter name.
        /// </summary>
        private List<IExporter> exporters;
        /// <summary>
        /// Destination zone for exported times; it starts as the platform's selected zone and is
        /// replaced whenever the time zone drop-down changes.
        /// </summary>
        private TradingPlatform.BusinessLayer.TimeZone selectedTimeZone;
        private ExporterSeparatorItem selectedSeparator = ExporterSeparatorItem.Comma;

        /// <summary>
        /// Returns ExportScreenPlugin plugin information: default display name, its visual properties.
        /// This method has to be declared static.
        /// </summary>
		public static PluginInfo GetInfo()
        {
            return new PluginInfo
            {
                Name = nameof(ExportScreenPlugin), // plugin title
                Title = "Export to file", // plugin description
                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen) // presentation parameters
                {
                    ResizeMode = NativeResizeMode.None, // resize mode for popup
                    WindowDefaultPositionType = NativeWindowDefaultPositionType.ScreenCenter, // popup position
                    HeaderVisible = true,
                },
            };
        }
        /// <summary>
        /// Default plugin size.
        /// </summary>
        public override Size DefaultSize => new Size(329, 474);

        /// <summary>
        /// Initialization of ExportScreenPlugin GUI.
        /// </summary>
        public override void Initialize()
        {
            base.Initialize();

            columnViewControllers = new List<ExporterColumnTemplateViewController>();
            // Reset here as well as at declaration, so each initialization starts from the same
            // default that the drop-down selection is built from.
            selectedSeparator = ExporterSeparatorItem.Comma;
            selectedTimeZone = Core.Instance.TimeUtils.SelectedTimeZone;

            // initialization of export button
            exportButton = new ButtonViewController(Window.Browser, "export");
            exportButton.Initialize();
            exportButton.Click += ExportButton_Click;
            // initialization of close button
            closeButton = new ButtonViewController(Window.Browser, "close");
            closeButton.Initialize();
            closeButton.Click += CloseButton_Click;
            // initializigation of checkAllCheckbox
            checkAllCheckbox = new CheckBoxViewController(Window.Browser, "checkAll");
            checkAllCheckbox.Initialize();
            checkAllCheckbox.ValueChanged += CheckAllCheckbox_ValueChanged;
            //initialization of separator drop down
            separatorDropDownController = new DropDownViewController(Window.Browser, "separator");
            separatorDropDownController.Initialize();
            // Each item shows the separator's formatted name and carries the separator itself as
            // its value; the separator handler matches on that value.
            separatorDropDownController.Items = GetAvailableSeparators().Select(s => new ComboItem(s.FormattedName, s.Separator)).ToList();
            separatorDropDownController.SelectedItem = new ComboItem(selectedSeparator.FormattedName, selectedSeparator.Separator);
            separatorDropDownController.ValueChanged += SeparatorDropDownController_ValueChanged;

            timezoneDropDownController = new DropDownViewController(Window.Browser, "timezone");
            timezoneDropDownController.Initialize();
            timezoneDropDownController.Items = GetAvalableTimeZones();
            // The list always holds at least the "General client" entry, and that entry carries
            // the current zone's serialized value, so this lookup selects it.
            if (timezoneDropDownController.Items.Count > 0)
                timezoneDropDownController.SelectedItem = timezoneDropDownController.Items.FirstOrDefault(c => c.Value.Equals(Core.Instance.TimeUtils.SelectedTimeZone.TimeZoneInfo.ToSerializedString()));
            timezoneDropDownController.ValueChanged += TimezoneDropDownController_ValueChanged;
        }

        public override void Populate(PluginParameters args = null)
        {
            base.Populate(args);

            exportButton.Populate();
            closeButton.Populate();
            checkAllCheckbox.Populate();

            // Without this parameter no column controllers are created and exporters stays unset.
            var exportData = args?.GetParam("PARAMETER") as ExporterData;
            if (exportData != null)
            {
                exporters = GetExporters();
                exporterData = exportData;

                foreach (var column in exporterData.Columns)
                {
                    AddExporterColumnViewController(column);
                }
            }
        }

        /// <summary>
        /// Dispose plugin and its resources.
        /// </summary>
		public override void Dispose()
        {
            // Each control is checked for null before unhooking its handler first and then
            // disposing it, so Dispose tolerates a plugin whose Initialize did not finish.
            if (exportButton != null)
            {
                exportButton.Click -= ExportButton_Click;
                exportButton.Dispose();
            }
            if (closeButton != null)
            {
                closeButton.Click -= CloseButton_Click;
                closeButton.Dispose();
            }
            if (checkAllCheckbox != null)
            {
                checkAllCheckbox.ValueChanged -= CheckAllCheckbox_ValueChanged;
                checkAllCheckbox.Dispose();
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

            foreach (var columnVM in columnViewControllers)
            {
                columnVM.ValueChanged -= ExporterColumnController_ValueChanged;
                columnVM.Dispose();
            }

            base.Dispose();
        }

        /// <summary>
        /// Hander for ValueChanged event of Checkbox view controller.
        /// </summary>
		private void CheckAllCheckbox_ValueChanged(ViewController viewController)
        {
            foreach (var columnVM in columnViewControllers)
            {
                // Pushes the master checkbox value onto every column, for example unchecking it
                // clears all column checkboxes.
                columnVM.Checked = checkAllCheckbox.Checked;
            }
        }

        /// <summary>
        /// Hander for Click event of Export button view controller.
        /// </summary>
        private void ExportButton_Click(object sender, EventArgs e)
        {
            /* Making copy of exporterData, but copying only visible columns and cells from them */
            var newExporterData = new ExporterData();
            // Visibility is read from the column itself, not from the column checkbox state.
            foreach (var column in exporterData.Columns)
            {
                if (column.Visible)
                    newExporterData.Columns.Add(column);
            }
            foreach (var row in exporterData.Rows)
            {
                var newRow = new ExporterRow();
                // Cell i is kept only when column i is visible; with columns A, B and C where only
                // B is hidden, the row [1, 2, 3] becomes [1, 3].
                for (int i = 0; i < row.Cells.Count; i++)
                {
                    if (exporterData.Columns[i].Visible)
                        newRow.Cells.Add(row.Cells[i]);
                }
                newExporterData.Rows.Add(newRow);
            }

            /* Createing exporter string and setting filepath filter*/
            var filterSB = new StringBuilder();
            foreach (var exporter in exporters)
            {
                // Each exporter's extension-with-comment entry is followed by a pipe; for two
                // exporters X and Y this yields "X|Y|".
                filterSB.Append($"{exporter.ExtensionWithComment}|");
            }

            // Stays empty unless the save command's callback assigns a path before SendCommand
            // returns; an empty path skips the export.
            string filePath = string.Empty;
            Application.Instance.SendCommand(new ApplicationCommandSaveFile()
            {
                FileName = exporterData.PanelName,
                Filter = filterSB.ToString().Trim('|'),
                Callback = str => { filePath = str; }
            });
            
            if (!string.IsNullOrEmpty(filePath))
            {
                var fileFormat = Path.GetExtension(filePath);
                // The exporter is picked by matching the chosen file's extension, ignoring case;
                // First throws when no exporter has that extension, for example when the user typed
                // a different one.
                var exporterName = exporters.First(exporter => string.Equals(exporter.Extension, fileFormat, StringComparison.OrdinalIgnoreCase)).Name;

                // Source zone is the platform's selected zone and destination is the drop-down
                // choice, so the exporter can convert times between them.
                Application.Instance.SendCommand(new ApplicationCommandExport()
                {
                    ExporterName = exporterName,
                    exporterParams = new ExporterParams()
                    {
                        exporterData = newExporterData,
                        FilePath = filePath,
                        SeparatorItem = selectedSeparator,
                        SourceTimezone = Core.Instance.TimeUtils.SelectedTimeZone,
                        DestinationTimezone = selectedTimeZone,
                    },
                    Callback = str =>
                    {
                        // The callback's string reports an error; an empty or null value means
                        // success and shows a notification, while any text is shown as a failure
                        // message.
                        if (string.IsNullOrEmpty(str))
                        {
                            Application.Instance.Notifications.ShowNotification("Export to file", "complete");
                        }
                        else
                        {
                            Core.Instance.PushDealTicket("Failed to export file", str);
                        }
                    }
                });
            }
            
            // Closes the popup whether the export was sent or the save dialog returned no path.
            Window.Close();
        }

        /// <summary>
        /// Hander for Click event of Close button view controller.
        /// </summary>
		private void CloseButton_Click(object sender, EventArgs e)
        {
            Window.Close();
        }

        /// <summary>
        /// Hander for ValueChanged event of Exporter Column view controller.
        /// </summary>
		private void ExporterColumnController_ValueChanged(ViewController viewController)
        {
            // Export is enabled only while at least one column checkbox is checked.
            exportButton.Enabled = columnViewControllers.Any(c => c.Checked);
        }

        /// <summary>
        /// Hander for ValueChanged event of Separator Drop down view controller.
        /// </summary>
		private void SeparatorDropDownController_ValueChanged(ViewController viewController)
        {
            // Finds the separator whose value equals the selected item's value; if none matches,
            // the previous separator is kept.
            var foundSeparator = GetAvailableSeparators().FirstOrDefault(s => s.Separator.Equals(separatorDropDownController.SelectedItem.Value));
            if (foundSeparator != null)
                selectedSeparator = foundSeparator;
        }

        /// <summary>
        /// Hander for ValueChanged event of Time zone Drop down view controller.
        /// </summary>
		private void TimezoneDropDownController_ValueChanged(ViewController viewController)
        {
            // The selected value is a serialized TimeZoneInfo and is rebuilt as a Custom zone;
            // choosing "General client" yields a Custom zone with the platform zone's rules.
            selectedTimeZone = new TradingPlatform.BusinessLayer.TimeZone(TimeZoneType.Custom, TimeZoneInfo.FromSerializedString(timezoneDropDownController.SelectedItem.Value.ToString()));
        }

        /// <summary>
        /// Receives exporters list from plugin manager
        /// </summary>
        private List<IExporter> GetExporters()
        {
            // The command's callback replaces this empty list; the method returns the loaded list
            // only if that callback runs before SendCommand returns.
            var exporters = new List<IExporter>();
            Application.Instance.SendCommand(new ApplicationCommandGetExporters()
            {
                Callback = (List<IExporter> loadedExporters) => exporters = loadedExporters
            });

            return exporters;
        }

        /// <summary>
        /// Creates new ExporterColumnViewController instance and adds to plugin controllers list. 
        /// </summary>
		public void AddExporterColumnViewController(ExporterColumn exporterColumn)
        {
            var columnVM = new ExporterColumnTemplateViewController(Window.Browser, exporterColumn, ID_CHECKBOX_LIST);
            // Setup runs in the order Initialize, Populate, Localize before the handler is
            // attached, so the enable handler is wired only to a fully set-up controller.
            columnVM.Initialize();
            columnVM.Populate();
            columnVM.Localize();

            columnVM.ValueChanged += ExporterColumnController_ValueChanged;
            columnViewControllers.Add(columnVM);
        }
        /// <summary>
        /// Gets available values of separator symbols list
        /// </summary>
        private List<ExporterSeparatorItem> GetAvailableSeparators()
        {
            // A new list is built on each call; its order is the drop-down order, and the handler
            // searches it by separator value.
            return
            [
                ExporterSeparatorItem.Comma,
                ExporterSeparatorItem.Semicolon,
                ExporterSeparatorItem.Tab,
                ExporterSeparatorItem.Whitespace,
            ];
        }

        private List<ComboItem> GetAvalableTimeZones()
        {
            // The first entry stands for the platform's current zone, labelled "General client",
            // and is serialized the same way as the system zones so that one parser handles both.
            var timeZones = new List<ComboItem>() { new ComboItem("General client", Core.Instance.TimeUtils.SelectedTimeZone.TimeZoneInfo.ToSerializedString()) };
            // One entry per system zone, labelled with its short name followed by the Cities text,
            // and valued with its serialized TimeZoneInfo for the change handler to parse back.
            timeZones.AddRange(TimeZoneInfo.GetSystemTimeZones().Select(t => new TradingPlatform.BusinessLayer.TimeZone(TimeZoneType.Custom, t)).Select(t => new ComboItem(t.ShortName + TradingPlatform.BusinessLayer.TimeZone.Cities(t), t.TimeZoneInfo.ToSerializedString())).ToList());

            return timeZones;
        }
    }
}
