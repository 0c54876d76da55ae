/*
 * Builds the advanced settings panel for a CSV history import: column separator, date, time and
 * combined date-time formats, file time zone, locale, a separate date and time checkbox, and one
 * ConfigureColumnParsingTemplateViewController row per column info held by the parser. Each
 * control's change handler writes its value back into the matching parser property. The parser
 * must be assigned before Populate. Its setter subscribes to ColumnsNeedUpdate, which rebuilds the
 * column rows, and to PreviewNeedUpdate, which recomputes preview data and refreshes every row.
 * Dispose disposes the rows and detaches from the parser's events.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace HistoryImportFromFileScreenPlugin
{
    internal sealed class ImportAdvancedSettingsViewController : ViewController, ILocalizable
    {
        /// <summary>
        /// The setter detaches from the previous parser before storing the new one, so only the
        /// current parser drives this panel. Assigning the same parser twice still leaves exactly
        /// one subscription per event, because the handlers are removed before they are added.
        /// </summary>
        public ImportHistoryCSVFileParser ImportHistoryCSVFileParser
        {
            get
            {
                return this.cSVFileParser;
            }
            set
            {
                if (this.cSVFileParser != null)
                {
                    this.cSVFileParser.ColumnsNeedUpdate -= this.ImportHistoryCSVFileParser_ColumnsNeedUpdate;
                    this.cSVFileParser.PreviewNeedUpdate -= this.ImportHistoryCSVFileParser_PreviewNeedUpdate;
                }

                this.cSVFileParser = value;

                this.cSVFileParser.ColumnsNeedUpdate += this.ImportHistoryCSVFileParser_ColumnsNeedUpdate;
                this.cSVFileParser.PreviewNeedUpdate += this.ImportHistoryCSVFileParser_PreviewNeedUpdate;

            }
        }
       
        private ImportHistoryCSVFileParser cSVFileParser;

        /// <summary>
        /// Rebuilt by PopulateColumnsSettings and walked in order whenever the preview changes.
        /// </summary>
        private List<ConfigureColumnParsingTemplateViewController> configureColumnParsingControllers;
        private TextBoxWithAutoCompleteViewController columnsSeparatorDropDownViewController;
        private TextBoxWithAutoCompleteViewController dateFormatDropDownViewController;
        private TextBoxWithAutoCompleteViewController timeFormatDropDownViewController;
        private TextBoxWithAutoCompleteViewController datTimeFormatDropDownViewController;

        private DropDownViewController timeZoneDropDownViewController;
        private DropDownViewController localeDropDownViewController;
        private CheckBoxViewController dateTimeInSameFieldCheckBoxViewController;


        /// <summary>
        /// The base element id is the literal "elementId". The child controls below bind to their
        /// own fixed HTML ids.
        /// </summary>
        public ImportAdvancedSettingsViewController(IHtmlBindable bindedObject) : base(bindedObject, "elementId")
        {

        }

        protected override void OnInitialize()
        {
            base.OnInitialize();

            configureColumnParsingControllers = new List<ConfigureColumnParsingTemplateViewController>();

            this.columnsSeparatorDropDownViewController = new TextBoxWithAutoCompleteViewController(this.BindedObject, "columns_separator");
            this.columnsSeparatorDropDownViewController.Initialize();
            this.columnsSeparatorDropDownViewController.ValueChanged += this.ColumnsSeparatorDropDownViewController_ValueChanged;

            this.dateFormatDropDownViewController = new TextBoxWithAutoCompleteViewController(this.BindedObject, "date_format");
            this.dateFormatDropDownViewController.Initialize();
            this.dateFormatDropDownViewController.ValueChanged += this.DateFormatDropDownViewController_ValueChanged;

            this.timeFormatDropDownViewController = new TextBoxWithAutoCompleteViewController(this.BindedObject, "time_format");
            this.timeFormatDropDownViewController.Initialize();
            this.timeFormatDropDownViewController.ValueChanged += this.TimeFormatDropDownViewController_ValueChanged;

            this.datTimeFormatDropDownViewController = new TextBoxWithAutoCompleteViewController(this.BindedObject, "date_time_format");
            this.datTimeFormatDropDownViewController.Initialize();
            this.datTimeFormatDropDownViewController.ValueChanged += this.DatTimeFormatDropDownViewController_ValueChanged;


            this.timeZoneDropDownViewController = new DropDownViewController(this.BindedObject, "file_time_zone");
            this.timeZoneDropDownViewController.Initialize();
            this.timeZoneDropDownViewController.ValueChanged += this.TimeZoneDropDownViewController_ValueChanged;

            this.localeDropDownViewController = new DropDownViewController(this.BindedObject, "file_locale");
            this.localeDropDownViewController.Initialize();
            this.localeDropDownViewController.ValueChanged += this.LocaleDropDownViewController_ValueChanged;

            this.dateTimeInSameFieldCheckBoxViewController = new CheckBoxViewController(this.BindedObject, "date_time_at_same_field");
            this.dateTimeInSameFieldCheckBoxViewController.Initialize();
            this.dateTimeInSameFieldCheckBoxViewController.ValueChanged += this.DateTimeInSameFieldCheckBoxViewController_ValueChanged;
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();

            #region Populate

            this.columnsSeparatorDropDownViewController.Populate();
            // Each option uses the same string as its text and its value. TextValue is then set
            // from the parser, so the box shows the current separator even if it is not in the
            // list.
            this.columnsSeparatorDropDownViewController.Items =
                ImportHistoryCSVFileParser.AllAvaliableSeparators
                .Select(item => new ComboItem(item, item)).ToList();
            this.columnsSeparatorDropDownViewController.TextValue = this.ImportHistoryCSVFileParser.CurrentSeparator;



            this.dateFormatDropDownViewController.Populate();
            this.dateFormatDropDownViewController.Items = ImportHistoryCSVFileParser.AllDateFormants
                .Select(item => new ComboItem(item, item)).ToList();
            this.dateFormatDropDownViewController.TextValue = this.ImportHistoryCSVFileParser.CurrentDateFormat;
            // The separate date and time boxes start hidden while the combined date-time box stays
            // visible. Only the checkbox's change handler switches them.
            this.dateFormatDropDownViewController.Visible = false;



            this.timeFormatDropDownViewController.Populate();
            this.timeFormatDropDownViewController.Items = ImportHistoryCSVFileParser.AllTimeFormants
                .Select(item => new ComboItem(item, item)).ToList();
            this.timeFormatDropDownViewController.TextValue = this.ImportHistoryCSVFileParser.CurrentTimeFormat;
            this.timeFormatDropDownViewController.Visible = false;

            this.datTimeFormatDropDownViewController.Populate();
            this.datTimeFormatDropDownViewController.Items = ImportHistoryCSVFileParser.AllDateTimeFormants
                .Select(item => new ComboItem(item, item)).ToList();
            this.datTimeFormatDropDownViewController.TextValue = this.ImportHistoryCSVFileParser.CurrentDateTimeFormat;


            var timezoneCmbItems = new List<ComboItem>();
            ComboItem selecteTimezoneCmbItems = null;
            // Time zones are listed by display name but store the Id as value. The current zone is
            // matched by Id, and if no system zone has that Id nothing is selected.
            foreach (TimeZoneInfo timeZoneInfo in TimeZoneInfo.GetSystemTimeZones())
            {
                var item = new ComboItem(timeZoneInfo.DisplayName, timeZoneInfo.Id);
                timezoneCmbItems.Add(item);
                if (timeZoneInfo.Id == this.ImportHistoryCSVFileParser.CurrentTimeZoneId)
                    selecteTimezoneCmbItems = item;
            }
            this.timeZoneDropDownViewController.Populate();
            this.timeZoneDropDownViewController.Items = timezoneCmbItems;
            this.timeZoneDropDownViewController.SelectedItem = selecteTimezoneCmbItems;

            var localeCmbItems = new List<ComboItem>();
            ComboItem selectedLocaleCmbItem = null;
            // Cultures are sorted by display name, then the invariant culture is removed and
            // reinserted at index 0. This keeps it listed once, at the top.
            var cultures = CultureInfo.GetCultures(CultureTypes.AllCultures).OrderBy((x) => x.DisplayName).ToList();
            cultures.Remove(CultureInfo.InvariantCulture);
            cultures.Insert(0, CultureInfo.InvariantCulture);

            foreach (CultureInfo culture in cultures)
            {
                var item = new ComboItem(culture.DisplayName, culture.Name);
                localeCmbItems.Add(item);
                // The selection is matched on culture Name, the same value stored in the item and
                // later written back to CurrentLocaleId.
                if (culture.Name == this.ImportHistoryCSVFileParser.CurrentLocaleId)
                    selectedLocaleCmbItem = item;
            }
            this.localeDropDownViewController.Populate();
            localeDropDownViewController.Items = localeCmbItems;
            this.localeDropDownViewController.SelectedItem = selectedLocaleCmbItem;

            this.dateTimeInSameFieldCheckBoxViewController.Populate();
            // Checked means the date and the time come from separate fields.
            this.dateTimeInSameFieldCheckBoxViewController.Checked = this.ImportHistoryCSVFileParser.DateTimeInSepareteFields;

            // The column rows are built last, after all file-wide settings are populated.
            PopulateColumnsSettings();  // bulding controlls 
            #endregion

        }

        /// <summary>
        /// Empties the "columns_wrapper" HTML container and the controller list, then builds one
        /// "configure_column" row per ParceColumnInfo. The object initializer sets the column info
        /// and parser before Initialize and Populate, because the row's OnPopulate reads them. The
        /// same handler runs again on ColumnsNeedUpdate, so rows always match the parser's current
        /// column list.
        /// </summary>
        private void PopulateColumnsSettings()
        {
            this.BindedObject.UpdateHtml("columns_wrapper", HtmlAction.Text, string.Empty);
            configureColumnParsingControllers.Clear();

            foreach (var columnInfo in this.ImportHistoryCSVFileParser.ParceColumnsInfo)
            {
                var configureColumnParsingController = new ConfigureColumnParsingTemplateViewController(this.BindedObject, "configure_column")
                {
                    CurrnetParceColumnInfo = columnInfo,
                    ImportHistoryCSVFileParser = this.ImportHistoryCSVFileParser
                };
                configureColumnParsingController.Initialize();
                configureColumnParsingController.Populate();

                this.configureColumnParsingControllers.Add(configureColumnParsingController);
            }
        }

        private void ImportHistoryCSVFileParser_PreviewNeedUpdate()
        {
            // Preview data is recomputed first, so each row's UpdateValue reads fresh Preview and
            // ParsingError values.
            this.ImportHistoryCSVFileParser.GetPreviewData();
            for (int i = 0; i < this.configureColumnParsingControllers.Count; i++)
            {
                this.configureColumnParsingControllers[i].UpdateValue();
            }
          
        }

        protected override void UpdateVisibility()
        {
            // The middle and bottom settings areas are shown or hidden together, following this
            // controller's Visible flag.
            this.BindedObject.UpdateHtml("advanced_settings_middle", Visible ? HtmlAction.Show : HtmlAction.Hide, "none");
            this.BindedObject.UpdateHtml("advanced_settings_bottom", Visible ? HtmlAction.Show : HtmlAction.Hide, "none");
        }
        /// <summary>
        /// Changing this panel's Enabled state has no effect on its child controls.
        /// </summary>
        protected override void UpdateEnability()
        {
        }

        /// <summary>
        /// The list is nulled after its rows are disposed, and the parser events are detached so it
        /// stops calling back into this panel.
        /// </summary>
        public override void Dispose()
        {
            if (configureColumnParsingControllers != null)
            {
                foreach (var item in configureColumnParsingControllers)
                    item.Dispose();
                configureColumnParsingControllers.Clear();
                configureColumnParsingControllers = null;
            }
            if (ImportHistoryCSVFileParser != null)
            {
                this.ImportHistoryCSVFileParser.ColumnsNeedUpdate -= this.ImportHistoryCSVFileParser_ColumnsNeedUpdate;
                this.ImportHistoryCSVFileParser.PreviewNeedUpdate -= this.ImportHistoryCSVFileParser_PreviewNeedUpdate;
            }
            base.Dispose();

        }

        /// <summary>
        /// Only the checkbox label is localized here.
        /// </summary>
        public void Localize()
        {
            this.dateTimeInSameFieldCheckBoxViewController.Label = loc._("Date & Time are separate fields");
        }

        #region ViewControllers event handlers 

        /// <summary>
        /// Each handler below copies its control's current value straight into the matching parser
        /// property.
        /// </summary>
        private void ColumnsSeparatorDropDownViewController_ValueChanged(ViewController viewController)
        {
            ImportHistoryCSVFileParser.CurrentSeparator = this.columnsSeparatorDropDownViewController.TextValue;
        }

        private void DateFormatDropDownViewController_ValueChanged(ViewController viewController)
        {
            ImportHistoryCSVFileParser.CurrentDateFormat = this.dateFormatDropDownViewController.TextValue;
        }

        private void TimeFormatDropDownViewController_ValueChanged(ViewController viewController)
        {
            ImportHistoryCSVFileParser.CurrentTimeFormat = this.timeFormatDropDownViewController.TextValue;
        }

        private void DatTimeFormatDropDownViewController_ValueChanged(ViewController viewController)
        {
            ImportHistoryCSVFileParser.CurrentDateTimeFormat = this.datTimeFormatDropDownViewController.TextValue;
        }

        private void TimeZoneDropDownViewController_ValueChanged(ViewController viewController)
        {
            // If the selected value is not a string, null is written as the time zone id.
            ImportHistoryCSVFileParser.CurrentTimeZoneId = this.timeZoneDropDownViewController.SelectedItem.Value as string;
        }

        private void LocaleDropDownViewController_ValueChanged(ViewController viewController)
        {
            ImportHistoryCSVFileParser.CurrentLocaleId = this.localeDropDownViewController.SelectedItem.Value as string;
        }

        private void DateTimeInSameFieldCheckBoxViewController_ValueChanged(ViewController viewController)
        {
            // When the flag is true the date and time boxes are shown and the combined box is
            // hidden; when it is false the reverse applies.
            ImportHistoryCSVFileParser.DateTimeInSepareteFields = this.dateTimeInSameFieldCheckBoxViewController.Checked;
            this.dateFormatDropDownViewController.Visible = this.timeFormatDropDownViewController.Visible = this.ImportHistoryCSVFileParser.DateTimeInSepareteFields;
            this.datTimeFormatDropDownViewController.Visible = !this.ImportHistoryCSVFileParser.DateTimeInSepareteFields;

            if (this.dateFormatDropDownViewController.Visible)
            {
                BindedObject.UpdateHtml(this.ElementId, HtmlAction.Show, "none");
                BindedObject.UpdateHtml(this.ElementId, HtmlAction.Show, "none");
                BindedObject.UpdateHtml(this.ElementId, HtmlAction.Hide, "none");
            }
            else
            {
                this.BindedObject.UpdateHtml(this.ElementId, HtmlAction.Hide, "none");
                BindedObject.UpdateHtml(this.ElementId, HtmlAction.Hide, "none");
                BindedObject.UpdateHtml(this.ElementId, HtmlAction.Show, "none");
            }
        }
        private void ImportHistoryCSVFileParser_ColumnsNeedUpdate()  // new info about columns is avaliable needs recreate settings and reparse file
        {
            PopulateColumnsSettings();
        }

        #endregion


    }
}
