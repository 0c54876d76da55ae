/*
 * Runs a screen where the user picks a CSV file, adjusts parsing settings, previews the parsed
 * columns and chooses a target period and history type before handing the configured parser to a
 * caller-supplied callback. Initialize binds every view controller to its browser element, and
 * Populate then reads the CALLBACK, SYMBOL and PARAMETER plugin parameters, so Populate relies on
 * Initialize having run first. Replacing the parser through its property rewires the
 * preview-update event and carries parser settings across instances in a static list. Each change
 * of file, column setup or advanced-settings mode goes through CheckErrors, which enables or
 * disables the start button and switches between the preview and the error panel.
 */
namespace HistoryImportFromFileScreenPlugin
{
    using System;
    using System.Collections.Generic;
    using System.Diagnostics;
    using System.Drawing;
    using System.Linq;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

    public sealed class HistoryImportFromFileScreenPlugin : Plugin
    {
        /// <summary>
        /// Static, so it is shared by every instance of this plugin: it receives the outgoing
        /// parser's Settings when a parser is replaced, and those settings are given to the next
        /// parser.
        /// </summary>
        private static IList<SettingItem> staticSettings;
        private HotInputViewController fileSelector;
        private ButtonViewController fileSelectorButtonViewController;
        private ButtonViewController openFileFolderButtonViewController;
        private ButtonViewController showAdvanceSettingsViewController;
        private ButtonViewController openAdvancedSettingsFormError;
        private ParsingPreviewViewController parsingPreviewViewController;
        private ParsingFileErrorViewController parsingFileErrorViewController;
        private ImportAdvancedSettingsViewController importAdvancedSettingsViewController;
        private TextBoxViewController importToSymbolViewController;
        private DropDownViewController importToAggregationViewController;
        private DropDownViewController importToHistoryTypeViewController;
        private ButtonViewController startImportButtonViewController;
        private ButtonViewController cancelImportButtonViewController;
        private ImportHistoryCSVFileParser csvFileParser;
        /// <summary>
        /// Assigned in Populate only when the CALLBACK parameter has exactly this delegate type;
        /// otherwise it keeps whatever value it had before.
        /// </summary>
        private Action<IHistoryDataProvider, Period, HistoryType> importHistoryCallback;
        private string filePath;

        public static new PluginInfo GetInfo()
        {
            return new PluginInfo()
            {
                Name = nameof(HistoryImportFromFileScreenPlugin),
                Title = loc.key("Import history from file"),
                WindowParameters =
                    new NativeWindowParameters(NativeWindowParameters.Screen)
                    {
                        CachingBehavior = CachingBehavior.On,
                        HeaderVisible = true,
                        WindowDefaultPositionType = NativeWindowDefaultPositionType.Screen,
                    },
            };
        }

        /// <summary>
        /// Public access to the shared parser settings, so the same settings can carry over to a
        /// later screen through this static list.
        /// </summary>
        public static IList<SettingItem> GeneralSettings { get => staticSettings; set => staticSettings = value; }

        /// <summary>
        /// Also used to restore the window when the advanced settings panel is hidden again.
        /// </summary>
        public override Size DefaultSize => new Size(490, 340);

        private ImportHistoryCSVFileParser ImportHistoryCSVFileParser
        {
            get =>
                this.csvFileParser;

            // The setter dereferences value, so it must not be null; it also uses
            // importAdvancedSettingsViewController and parsingPreviewViewController, so it may
            // only run after Initialize.
            set
            {
                // Before the old parser is dropped, its handler is detached so it no longer
                // triggers CheckErrors, and its current settings are saved to the shared list.
                if (this.csvFileParser != null)
                {
                    this.csvFileParser.PreviewNeedUpdate -= this.CSVFileParser_PreviewNeedUpdate;
                    GeneralSettings = this.csvFileParser.Settings;
                }

                this.csvFileParser = value;

                // On the first replacement no settings have been saved yet, so the new parser
                // keeps its own settings and only later parsers inherit them.
                if (GeneralSettings != null)
                {
                    this.csvFileParser.Settings = GeneralSettings;
                }

                this.csvFileParser.PreviewNeedUpdate += this.CSVFileParser_PreviewNeedUpdate;
                // Both child controllers are pointed at the same parser instance, so edits in the
                // advanced panel and the preview act on the object that is finally handed to the
                // callback.
                this.importAdvancedSettingsViewController.ImportHistoryCSVFileParser = this.csvFileParser;
                this.parsingPreviewViewController.ImportHistoryCSVFileParser = this.csvFileParser;
            }
        }

        public override void Initialize()
        {
            base.Initialize();

            // The hot input and the button below are bound to the same "file_selector" element id
            // and share one click handler, so either one opens the file dialog.
            this.fileSelector = new HotInputViewController(this.Window.Browser, "file_selector");
            this.fileSelector.Initialize();
            this.fileSelector.Click += this.FileSelector_Click;

            this.fileSelectorButtonViewController = new ButtonViewController(this.Window.Browser, "file_selector");
            this.fileSelectorButtonViewController.Initialize();
            this.fileSelectorButtonViewController.Click += this.FileSelector_Click;

            this.openFileFolderButtonViewController = new ButtonViewController(this.Window.Browser, "open_file_folder");
            this.openFileFolderButtonViewController.Initialize();
            this.openFileFolderButtonViewController.Click += this.OpenFileFolderButtonViewController_Click;

            this.showAdvanceSettingsViewController = new ButtonViewController(this.Window.Browser, "show_advanced_settings");
            this.showAdvanceSettingsViewController.Initialize();
            // Checkbox behaviour makes each click toggle Checked, which
            // UpdateAdvancedSettingsVisibility then reads to decide which panel to show.
            this.showAdvanceSettingsViewController.Behavior = ButtonViewControllerBehavior.Checkbox;
            this.showAdvanceSettingsViewController.Click += this.ShowAdvanceSettingsViewController_Click;

            this.openAdvancedSettingsFormError = new ButtonViewController(this.Window.Browser, "open_advanced_settings_from_error");
            this.openAdvancedSettingsFormError.Initialize();
            this.openAdvancedSettingsFormError.Click += this.OpenAdvancedSettingsFormError_Click;

            this.parsingPreviewViewController = new ParsingPreviewViewController(this.Window.Browser, "parsing_preview");
            this.parsingPreviewViewController.Initialize();

            this.parsingFileErrorViewController = new ParsingFileErrorViewController(this.Window.Browser, "parsing_error");
            this.parsingFileErrorViewController.Initialize();

            this.importAdvancedSettingsViewController = new ImportAdvancedSettingsViewController(this.Window.Browser);
            this.importAdvancedSettingsViewController.Initialize();

            this.importToSymbolViewController = new TextBoxViewController(this.Window.Browser, "import_to_symbol", false);
            this.importToSymbolViewController.Initialize();

            this.importToAggregationViewController = new DropDownViewController(this.Window.Browser, "basePeriod");
            this.importToAggregationViewController.Initialize();
            this.importToAggregationViewController.ValueChanged += this.ImportToAggregationViewController_ValueChanged;

            this.importToHistoryTypeViewController = new DropDownViewController(this.Window.Browser, "historyType");
            this.importToHistoryTypeViewController.Initialize();
            this.importToHistoryTypeViewController.ValueChanged += this.ImportToHistoryTypeViewController_ValueChanged;

            this.startImportButtonViewController = new ButtonViewController(this.Window.Browser, "start_import");
            this.startImportButtonViewController.Initialize();
            this.startImportButtonViewController.Click += this.StartImportButtonViewController_Click;

            this.cancelImportButtonViewController = new ButtonViewController(this.Window.Browser, "cancel_import");
            this.cancelImportButtonViewController.Initialize();
            this.cancelImportButtonViewController.Click += this.CancelImportButtonViewController_Click;
        }

        public override void Populate(PluginParameters args = null)
        {
            base.Populate(args);

            // The pattern match ignores a missing parameter or one of another type instead of
            // throwing a cast error.
            if (args.GetParam("CALLBACK") is Action<IHistoryDataProvider, Period, HistoryType> callback)
            {
                this.importHistoryCallback = callback;
            }

            // A fresh parser is created on each Populate, and the property setter copies in the
            // settings saved from the previous parser.
            this.ImportHistoryCSVFileParser = new ImportHistoryCSVFileParser();

            this.fileSelector.Populate();
            this.fileSelectorButtonViewController.Populate();

            this.openFileFolderButtonViewController.Populate();

            this.showAdvanceSettingsViewController.Populate();
            // Each Populate resets the screen to basic mode: checkbox off, error and advanced
            // panels hidden.
            this.showAdvanceSettingsViewController.Checked = false;

            this.openAdvancedSettingsFormError.Populate();

            this.parsingPreviewViewController.Populate();

            this.parsingFileErrorViewController.Populate();
            this.parsingFileErrorViewController.Visible = false;

            this.importAdvancedSettingsViewController.Populate();
            this.importAdvancedSettingsViewController.Visible = false;

            this.importToSymbolViewController.Populate();
            this.importToSymbolViewController.Enabled = false;

            // With a symbol given, its name is displayed and its price formatter is passed to the
            // parser; without one a fixed default name is shown.
            if (args.GetParam("SYMBOL") is Symbol symbol)
            {
                this.importToSymbolViewController.Text = symbol.Name;
                this.csvFileParser.FormatPrice = symbol.FormatPrice;
            }
            else
            {
                this.importToSymbolViewController.Text = "CustomSymbol_1";
            }

            this.importToAggregationViewController.Populate();
            this.importToAggregationViewController.Items = GetBasePeriods().ToList();
            // When the parser's ResultPeriod is still default the predicate is true for every
            // item, so the first entry (1 tick) is selected; otherwise the item with the matching
            // period is chosen. A period outside the four listed would make First throw.
            this.importToAggregationViewController.SelectedItem = this.importToAggregationViewController.Items.First(x => this.ImportHistoryCSVFileParser.ResultPeriod == default || (Period)x.Value == this.ImportHistoryCSVFileParser.ResultPeriod);

            this.importToHistoryTypeViewController.Populate();
            // Called explicitly so the history type list matches the period chosen just above.
            this.PopulateHistoryTypes();

            this.startImportButtonViewController.Populate();

            this.cancelImportButtonViewController.Populate();

            // Set last because the FilePath setter runs CheckErrors, which needs the parser and
            // every controller populated above; a missing or non-string parameter gives an empty
            // path.
            this.FilePath = args.GetParam("PARAMETER") as string ?? string.Empty;
        }

        public override void Localize()
        {
            base.Localize();

            this.openFileFolderButtonViewController.Tooltip = loc._("Open containing folder");
            this.startImportButtonViewController.Text = loc._("START IMPORT");
            this.cancelImportButtonViewController.Text = loc._("CANCEL");
            // Static labels are filled by writing localized text straight into the elements with
            // these ids.
            this.Window.Browser.UpdateHtml("source_label", HtmlAction.SetInnerHtml, loc._("Source"));
            this.Window.Browser.UpdateHtml("result_label", HtmlAction.SetInnerHtml, loc._("Result"));
            this.importToAggregationViewController.Localize(this.PluginInfo.FolderName);
            this.importToHistoryTypeViewController.Localize(this.PluginInfo.FolderName);
            this.Window.Browser.UpdateHtml("separator_label", HtmlAction.SetInnerHtml, loc._("Separator"));
            this.Window.Browser.UpdateHtml("time_zone_label", HtmlAction.SetInnerHtml, loc._("Imported data time zone"));
            this.Window.Browser.UpdateHtml("regional_settings_label", HtmlAction.SetInnerHtml, loc._("Data regional settings"));
            this.Window.Browser.UpdateHtml("date_time_format_label", HtmlAction.SetInnerHtml, loc._("Date/Time format"));
            this.Window.Browser.UpdateHtml("date_format_label", HtmlAction.SetInnerHtml, loc._("Date format"));
            this.Window.Browser.UpdateHtml("time_format_label", HtmlAction.SetInnerHtml, loc._("Time format"));
            this.Window.Browser.UpdateHtml("result_value_label", HtmlAction.SetInnerHtml, loc._("Result value"));
            this.Window.Browser.UpdateHtml("source_value_label", HtmlAction.SetInnerHtml, loc._("Source value"));
            this.Window.Browser.UpdateHtml("preview_label", HtmlAction.SetInnerHtml, loc._("Preview"));
            this.Window.Browser.UpdateHtml("import_to_symbol:label", HtmlAction.SetInnerHtml, loc._("Importing to symbol"));
            this.Window.Browser.UpdateHtml("import_aggregation_label", HtmlAction.SetInnerHtml, loc._("Import aggregation"));
            this.Window.Browser.UpdateHtml("import_data_type", HtmlAction.SetInnerHtml, loc._("Import data type"));
            this.Window.Browser.UpdateHtml("please_open_label", HtmlAction.SetInnerHtml, loc._("Please open an"));
            this.Window.Browser.UpdateHtml("open_advanced_settings_from_error:button", HtmlAction.SetInnerHtml, loc._("advanced settings section"));
            this.Window.Browser.UpdateHtml("to_setup_required_label", HtmlAction.SetInnerHtml, loc._("to setup the required data source"));
            // The null-conditional call skips the advanced settings panel if it was never created.
            this.importAdvancedSettingsViewController?.Localize();
        }

        public override void Dispose()
        {
            // The two action buttons are detached from their handlers and disposed before the base
            // plugin is disposed.
            this.startImportButtonViewController.Click -= this.StartImportButtonViewController_Click;
            this.startImportButtonViewController.Dispose();
            this.cancelImportButtonViewController.Click -= this.CancelImportButtonViewController_Click;
            this.cancelImportButtonViewController.Dispose();

            base.Dispose();
        }

        private void StartImportButtonViewController_Click(object sender, EventArgs e)
        {
            // The parser itself is passed as the history data provider, together with the period
            // and history type chosen on this screen, and the window is closed right after the
            // callback returns.
            this.importHistoryCallback(this.ImportHistoryCSVFileParser, this.ImportHistoryCSVFileParser.ResultPeriod, this.ImportHistoryCSVFileParser.ResultHistoryType);
            this.Window.Close();
        }

        private void CancelImportButtonViewController_Click(object sender, EventArgs e)
        {
            this.Window.Close();
        }

        private void OpenFileFolderButtonViewController_Click(object sender, EventArgs e)
        {
            // The file check and the process launch run on a background task rather than in the
            // click handler; if the file does not exist, nothing happens.
            System.Threading.Tasks.Task.Factory.StartNew(
                () =>
                {
                    if (!System.IO.File.Exists(this.ImportHistoryCSVFileParser.FilePath))
                    {
                        return;
                    }

                    // Explorer's /select switch opens the containing folder with the file
                    // highlighted, and the quotes keep paths with spaces as a single argument.
                    var arguments = $"/select, \"{this.ImportHistoryCSVFileParser.FilePath}\"";
                    var startInfo = new ProcessStartInfo()
                    {
                        FileName = "explorer",
                        Arguments = arguments,
                    };

                    Process.Start(startInfo);
                });
        }

        private void FileSelector_Click(object sender, EventArgs e)
        {
            // The open-file dialog starts in the current path; a null or empty result, such as
            // when the dialog is cancelled, leaves the current path unchanged.
            Application.Instance.SendCommand(new ApplicationCommandOpenFile
            {
                Filter = "Comma-Separated Values(.csv) | *.csv",
                callBack = (arg) =>
                {
                    if (!string.IsNullOrEmpty(arg))
                    {
                        this.FilePath = arg;
                    }
                },
                extensions = new List<string> { ".csv" },
                InitialDirectory = this.FilePath,
            });
        }

        private void ShowAdvanceSettingsViewController_Click(object sender, EventArgs e)
        {
            this.UpdateAdvancedSettingsVisibility();
        }

        private void OpenAdvancedSettingsFormError_Click(object sender, EventArgs e)
        {
            // The link in the error panel switches the checkbox on in code, so the advanced panel
            // is opened the same way as a manual toggle.
            this.showAdvanceSettingsViewController.Checked = true;
            this.UpdateAdvancedSettingsVisibility();
        }

        /// <summary>
        /// Shows either the preview or the advanced settings panel. The window is resized to
        /// 485x700 for the advanced panel or back to 490x340, and CheckErrors then runs again
        /// because the error panel is shown only in basic mode.
        /// </summary>
        private void UpdateAdvancedSettingsVisibility()
        {
            if (this.showAdvanceSettingsViewController.Checked)
            {
                this.parsingPreviewViewController.Visible = false;
                this.importAdvancedSettingsViewController.Visible = true;
                this.Window.Size = new Size(485, 700);
            }
            else
            {
                this.parsingPreviewViewController.Visible = true;
                this.importAdvancedSettingsViewController.Visible = false;
                this.Window.Size = this.DefaultSize;
            }

            this.CheckErrors();
        }

        public string FilePath
        {
            get => this.filePath;
            // The private setter keeps the selector's title and tooltip, the parser's path and the
            // error state in step with every path change.
            private set
            {
                this.filePath = value;
                this.fileSelector.Title = this.filePath;
                this.fileSelector.Tooltip = this.filePath;
                this.ImportHistoryCSVFileParser.FilePath = this.filePath;
                this.CheckErrors();
            }
        }

        private void ImportToAggregationViewController_ValueChanged(ViewController viewController)
        {
            // The list of allowed history types depends on the period, so the parser's period is
            // updated first and then the history type list is rebuilt from it.
            this.ImportHistoryCSVFileParser.ResultPeriod = (Period)this.importToAggregationViewController.SelectedItem.Value;
            this.PopulateHistoryTypes();
        }

        private void ImportToHistoryTypeViewController_ValueChanged(ViewController viewController)
        {
            // The selected history type goes straight to the parser, which is what StartImport
            // passes to the callback.
            this.ImportHistoryCSVFileParser.ResultHistoryType = (HistoryType)this.importToHistoryTypeViewController.SelectedItem.Value;
        }

        private void CSVFileParser_PreviewNeedUpdate()
        {
            // Any parser change that affects the preview, including edits made in the advanced
            // panel, re-runs validation.
            this.CheckErrors();
        }

        private void PopulateHistoryTypes()
        {
            // Bar periods offer Ask, Bid, Last and Mark, while the 1 tick period offers only
            // Bid/Ask (midpoint) and Last.
            this.importToHistoryTypeViewController.Items = this.ImportHistoryCSVFileParser.ResultPeriod != Period.TICK1
            ? new List<ComboItem>
            {
                new ComboItem(loc.key("Ask"), HistoryType.Ask),
                new ComboItem(loc.key("Bid"), HistoryType.Bid),
                new ComboItem(loc.key("Last"), HistoryType.Last),
                new ComboItem(loc.key("Mark"), HistoryType.MarkPrice),
            }
            : new List<ComboItem>
            {
                new ComboItem(loc.key("Bid/Ask"), HistoryType.Midpoint),
                new ComboItem(loc.key("Last"), HistoryType.Last),
            };

            // The current history type is kept if the new list contains it. For example, switching
            // from 1 minute with Ask to 1 tick finds no Ask entry, so the first item, Bid/Ask, is
            // selected; Last survives either switch.
            ComboItem existedResultHistoryControllerItem = this.importToHistoryTypeViewController.Items.FirstOrDefault(c => (HistoryType)c.Value == this.ImportHistoryCSVFileParser.ResultHistoryType);

            if (existedResultHistoryControllerItem == null)
            {
                this.importToHistoryTypeViewController.SelectedItem = this.importToHistoryTypeViewController.Items.FirstOrDefault();
            }
            else
            {
                this.importToHistoryTypeViewController.SelectedItem = existedResultHistoryControllerItem;
            }
        }

        /// <summary>
        /// Checks are made in order and only the first failure is reported: the file must exist,
        /// then at least one column must be enabled, and only then is preview data built and
        /// scanned for the first column marked with a parsing error.
        /// </summary>
        private void CheckErrors()
        {
            string error = string.Empty;
            if (!this.ImportHistoryCSVFileParser.FileIsExist)
            {
                error = loc._("No file selected");
            }
            else if (!this.ImportHistoryCSVFileParser.ParceColumnsInfo.Any(x => x.Enabled))
            {
                error = loc._("No enabled columns");
            }
            else
            {
                // Preview data is regenerated only once the file exists and a column is enabled,
                // and before the ParsingError flags are read.
                this.ImportHistoryCSVFileParser.GetPreviewData();

                ParceColumnInfo parseError = this.ImportHistoryCSVFileParser.ParceColumnsInfo.FirstOrDefault(x => x.ParsingError);

                if (parseError != null)
                {
                    // The message is the column's localized label followed by a localized suffix,
                    // so only the first failing column is named.
                    error = loc._(parseError.Label) + " " + loc._("parsing error");
                }
            }

            if (string.IsNullOrEmpty(error))
            {
                this.startImportButtonViewController.Enabled = true;
                this.parsingFileErrorViewController.Visible = false;
                // In advanced mode the preview stays hidden because that panel takes its place.
                if (!this.showAdvanceSettingsViewController.Checked)
                {
                    this.parsingPreviewViewController.Visible = true;
                }
            }
            else
            {
                // Any error blocks the import. In basic mode the preview is replaced by the error
                // panel with the message as its header, while in advanced mode the error panel is
                // hidden because the advanced panel is showing.
                this.startImportButtonViewController.Enabled = false;
                if (!this.showAdvanceSettingsViewController.Checked)
                {
                    this.parsingPreviewViewController.Visible = false;
                    this.parsingFileErrorViewController.ErrorHeader = error;
                    this.parsingFileErrorViewController.Visible = true;
                }
                else
                {
                    this.parsingFileErrorViewController.Visible = false;
                }
            }
        }

        /// <summary>
        /// A new list is built on each call, and its order matters: Populate selects the first
        /// entry, 1 tick, when the parser has no period set yet.
        /// </summary>
        private static IEnumerable<ComboItem> GetBasePeriods()
        {
            return new List<ComboItem>
            {
                new ComboItem(loc.key("1 tick"), Period.TICK1),
                new ComboItem(loc.key("1 second"), Period.SECOND1),
                new ComboItem(loc.key("1 minute"), Period.MIN1),
                new ComboItem(loc.key("1 day"), Period.DAY1),
            };
        }
    }
}
