/*
 * Turns a delimited text file of price history into platform history items: it picks the item type
 * and column layout, lets a preview of the first data row be shown, and then reads the file in
 * batches. Setting the path, result type, period, separator or date-time layout rebuilds the
 * column map, because each map entry's enabled state and column index depend on the file's column
 * count and on the result type. Those setters raise ColumnsNeedUpdate and then PreviewNeedUpdate,
 * and the listener is expected to call GetPreviewData. GetHistory keeps one reader open across
 * calls, so each call resumes where the previous one stopped until AllDataAlreadyProvided is set.
 */
namespace HistoryImportFromFileScreenPlugin
{
    using System;
    using System.Collections.Generic;
    using System.Globalization;
    using System.IO;
    using System.Linq;
    using System.Reflection;
    using System.Threading;
    using TradingPlatform.BusinessLayer;

    /// <summary>
    /// Parser of historical .csv file
    /// </summary>
    internal sealed class ImportHistoryCSVFileParser : IHistoryDataProvider, ICustomizable, IDisposable
    {
        /// <summary>
        /// Text shown as a column's preview when the first data row could not be parsed for that
        /// column.
        /// </summary>
        public const string COLUMN_NO_VALUE = "Parsing error";

        /// <summary>
        /// Upper bound on lines read per GetHistory call, so a large file is handed over in batches
        /// rather than all at once.
        /// </summary>
        private const int PROCESS_ROWS_FOR_STEP = 100000;

        /// <summary>
        /// Used for formating double values
        /// </summary>
        public Func<double, string> FormatPrice;

        /// <summary>
        /// Full path to file
        /// </summary>
        private string filePath;

        /// <summary>
        /// Together with resultPeriod, this decides which item type ParceRow creates and which
        /// value columns GetDefaultFieldsMap offers.
        /// </summary>
        private HistoryType resultHistoryType;

        /// <summary>
        /// When this equals Period.TICK1, rows become tick or last items; any other value makes
        /// rows into bars, and its Ticks length pads the requested time range in GetHistory.
        /// </summary>
        private Period resultPeriod;

        /// <summary>
        /// Current file sepraretor
        /// </summary>
        private string currentSeparator;

        /// <summary>
        /// Current DateFormat for parsing values
        /// </summary>
        private string currentDateFormat;

        /// <summary>
        /// Current TimeFormat for parsing values
        /// </summary>
        private string currentTimeFormat;

        /// <summary>
        /// Current DateTimeFormat for parsing values
        /// </summary>
        private string currentDateTimeFormat;

        /// <summary>
        /// Flag shows if DateTime stored in separate colomns
        /// </summary>
        private bool dateTimeInTheSameField;

        /// <summary>
        /// Zone that the file's times are written in; ParceRow converts from it to UTC, and when it
        /// equals the UTC id no conversion happens.
        /// </summary>
        private string currentTimeZoneId;

        /// <summary>
        /// Culture used for both number and date parsing, so decimal separators and AM/PM
        /// designators must match it.
        /// </summary>
        private CultureInfo currentLocale;

        /// <summary>
        /// Header row of file if one exist.
        /// </summary>
        private string headerRow;

        /// <summary>
        /// First data row which may be used if ther are not header
        /// </summary>
        private string firstDataRow;
        /// <summary>
        /// List of parce fields
        /// </summary>
        public readonly List<ParceColumnInfo> ParceColumnsInfo;

        /// <summary>
        /// Dictionary of columns indealsand thier names from file
        /// </summary>
        public readonly Dictionary<int, string> FileColumnsNames = new Dictionary<int, string>();

        /// <summary>
        /// Reader for file.
        /// </summary>
        private StreamReader reader;

        /// <summary>
        /// File stream
        /// </summary>
        private FileStream fileStream;

        /// <summary>
        /// Initializes new isntance of <see cref="ImportHistoryCSVFileParser"/>
        /// </summary>
        public ImportHistoryCSVFileParser()
        {
            // The defaults are UTC and invariant culture, which make ParceRow skip time zone
            // conversion and read '.' as the decimal point.
            this.currentTimeZoneId = TimeZoneInfo.Utc.Id;
            this.currentLocale = CultureInfo.InvariantCulture;
            this.ParceColumnsInfo = new List<ParceColumnInfo>();
            // The first entry of each static list is the default, here ";" and the ISO-style date
            // formats.
            this.currentSeparator = AllAvaliableSeparators.First().ToString();
            this.currentDateFormat = AllDateFormants.First();
            this.currentTimeFormat = AllTimeFormants.First();
            this.currentDateTimeFormat = AllDateTimeFormants.First();
            // The default uses the current culture's formatting; callers can replace it with
            // something precise to the symbol.
            this.FormatPrice = x => x.ToString();
        }

        /// <summary>
        /// Set only by GetHistory, when the reader reaches end of stream at the start of a loop
        /// step; a batch that ends exactly on the last line leaves it false until the next call
        /// returns null.
        /// </summary>
        public bool AllDataAlreadyProvided { get; private set; }

        /// <summary>
        /// Event invoked when columns in preview data need to be updated
        /// </summary>
        public event Action ColumnsNeedUpdate;

        /// <summary>
        /// Event invoked when the preview need to be updated
        /// </summary>
        public event Action PreviewNeedUpdate;

        /// <summary>
        /// Information about file, is it exist
        /// </summary>
        public bool FileIsExist { get; private set; }

        /// <summary>
        /// Gets or sets source file path. After init the <see cref="PreprocessFile"/> method immediately called.
        /// </summary>
        public string FilePath
        {
            get => this.filePath;
            set
            {
                this.filePath = value;
                // PreprocessFile must run before GetDefaultFieldsMap, because AddPropInfo enables
                // and clamps columns using the FileColumnsCount that preprocessing computes.
                this.PreprocessFile();
                this.GetDefaultFieldsMap();
                this.ColumnsNeedUpdate?.Invoke();

                this.OnUpdatePreview();
            }
        }

        /// <summary>
        /// Gets or sets result history data type
        /// </summary>
        public HistoryType ResultHistoryType
        {
            get => this.resultHistoryType;
            set
            {
                this.resultHistoryType = value;

                // Changing the type can swap the value columns, for example Ask/Bid for
                // Price/Volume, so the map is rebuilt; column indexes chosen earlier carry over by
                // position.
                this.GetDefaultFieldsMap();
                this.ColumnsNeedUpdate?.Invoke();
                this.OnUpdatePreview();
            }
        }

        /// <summary>
        /// Gets or sets result history periodicity
        /// </summary>
        public Period ResultPeriod
        {
            get => this.resultPeriod;
            set
            {
                this.resultPeriod = value;

                // Switching between TICK1 and any other period changes both the item type and the
                // column set, so the map is rebuilt before listeners are notified.
                GetDefaultFieldsMap();
                ColumnsNeedUpdate?.Invoke();
                OnUpdatePreview();
            }
        }

        /// <summary>
        /// Gets or sets current file sepraretor
        /// </summary>
        public string CurrentSeparator
        {
            get => this.currentSeparator;
            set
            {
                this.currentSeparator = value;

                // A new separator changes how the header splits, so the column count and names are
                // recomputed before the map that depends on them.
                this.UpdateFileColumsData();
                this.GetDefaultFieldsMap();
                this.ColumnsNeedUpdate?.Invoke();
                this.OnUpdatePreview();
            }
        }

        /// <summary>
        /// Gets or sets current DateFormat for parsing values
        /// </summary>
        public string CurrentDateFormat
        {
            get => this.currentDateFormat;
            set
            {
                this.currentDateFormat = value;
                // Only the parse result changes, not the column set, so only the preview is
                // refreshed.
                this.OnUpdatePreview();
            }
        }

        /// <summary>
        /// Gets or sets current TimeFormat for parsing values
        /// </summary>
        public string CurrentTimeFormat
        {
            get => this.currentTimeFormat;
            set
            {
                this.currentTimeFormat = value;
                this.OnUpdatePreview();
            }
        }

        /// <summary>
        /// Gets or sets current DateTimeFormat for parsing values
        /// </summary>
        public string CurrentDateTimeFormat
        {
            get => this.currentDateTimeFormat;
            set
            {
                this.currentDateTimeFormat = value;
                this.OnUpdatePreview();
            }
        }

        /// <summary>
        /// Gets or sets flag shows if DateTime stored in separate colomns
        /// </summary>
        public bool DateTimeInSepareteFields
        {
            // True means date and time come from two columns, "Date" and "Time"; false means one
            // "Date/Time" column read with CurrentDateTimeFormat.
            get => this.dateTimeInTheSameField;
            set
            {
                this.dateTimeInTheSameField = value;
                // The map is rebuilt because the number of date columns changes between one and
                // two, which shifts the default index of every value column.
                this.GetDefaultFieldsMap();
                this.ColumnsNeedUpdate?.Invoke();
                this.OnUpdatePreview();
            }
        }

        /// <summary>
        /// Gets or sets current time zone id
        /// </summary>
        public string CurrentTimeZoneId
        {
            get => this.currentTimeZoneId;
            set
            {
                this.currentTimeZoneId = value;
                this.OnUpdatePreview();
            }
        }

        /// <summary>
        /// Takes an IETF tag such as "en-US"; a null lookup result falls back to the invariant
        /// culture.
        /// </summary>
        public string CurrentLocaleId
        {
            get => this.currentLocale.Name;
            set
            {
                var newCultureInfo = CultureInfo.GetCultureInfoByIetfLanguageTag(value);
                this.currentLocale = newCultureInfo ?? CultureInfo.InvariantCulture;
                this.OnUpdatePreview();
            }
        }

        /// <summary>
        /// Number of non-empty fields in the header, or in the first data row when there is no
        /// header; zero when the file is missing or empty.
        /// </summary>
        public int FileColumnsCount { get; private set; }

        /// <summary>
        /// Gets list of all avaliable separtors
        /// </summary>
        public static List<string> AllAvaliableSeparators
            => new List<string> { ";", ":", "-", "|", ".", ",", };

        /// <summary>
        /// Gets list of all known date formats
        /// </summary>
        public static List<string> AllDateFormants
            => new List<string> { "yyyy-MM-dd", "MM/dd/yyyy", "dd.MM.yyyy", "yyyyMMdd", };

        /// <summary>
        /// Gets list of all known time formats
        /// </summary>
        public static List<string> AllTimeFormants
            => new List<string> { "HH:mm:ss", "HH:mm:ss.FFF", "HHmmss", "HH:mm", "hh:mm tt", "h:mm tt", "H:mm", };

        /// <summary>
        /// Gets list of all known date time formats
        /// </summary>
        public static List<string> AllDateTimeFormants
            => new List<string>
            {
                "yyyy-MM-dd HH:mm:ss",
                "yyyy-MM-dd HH:mm:ss.FFF",
                "yyyy-MM-dd HHmmss",
                "HH:mm:ss yyyy-MM-dd",
                "HH:mm:ss.FFF yyyy-MM-dd",
                "HHmmss yyyy-MM-dd",
                "yyyy-MM-dd",
            };

        /// <summary>
        /// Generates preview data.
        /// </summary>
        public void GetPreviewData()
        {
            // Parses the stored first data row, which also sets ParsingError on every map entry
            // reached; the result is null only when that row is empty, and then previews are left
            // unchanged.
            IHistoryItem preview = this.ParceRow(this.firstDataRow);

            if (preview != null)
            {
                foreach (var item in this.ParceColumnsInfo)
                {
                    // A disabled column is shown as a placeholder whatever the row holds.
                    if (item.Enabled == false)
                    {
                        item.Preview = "- -";
                    }

                    else if (item.ParsingError == true)
                    {
                        item.Preview = COLUMN_NO_VALUE._();
                    }
                    else
                    {
                        switch (item.Label)
                        {
                            case "Date/Time":
                                // ParceRow stores UTC ticks, so the value is converted back
                                // through the platform's time utilities before being formatted in
                                // the chosen layout.
                                DateTime dt = preview.TimeLeft;
                                dt = Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(dt);
                                item.Preview = dt.ToString(this.CurrentDateTimeFormat);
                                break;

                            case "Date":
                                DateTime d = preview.TimeLeft;
                                d = Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(d);
                                item.Preview = d.ToString(this.CurrentDateFormat);
                                break;

                            case "Time":
                                DateTime t = preview.TimeLeft;
                                t = Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(t);
                                item.Preview = t.ToString(this.CurrentTimeFormat);
                                break;

                            case "Price":
                            case "Ask":
                            case "Bid":
                            case "Open":
                            case "High":
                            case "Low":
                            case "Close":
                                // Each price label maps to a double property, so the reflected
                                // value is unboxed as double and passed through the price
                                // formatter.
                                double priceValue = (double)item.PropertyInfo.GetValue(preview);
                                item.Preview = this.FormatPrice(priceValue);
                                break;

                            case "Volume":
                            case "Ask size":
                            case "Bid size":
                                item.Preview = ((double)item.PropertyInfo.GetValue(preview)).ToString();
                                break;

                            case "Ticks":
                                // The bar tick count is a long property; reading it as double
                                // would throw an invalid cast.
                                item.Preview = ((long)item.PropertyInfo.GetValue(preview)).ToString();
                                break;
                        }
                    }
                }
            }
        }

        public HistoryHolder GetHistory(CancellationToken cancellationToken)
        {
            if (this.reader == null)
            {
                // Opened lazily on the first call and kept in fields, so later calls continue from
                // the current line; Dispose closes it.
                this.fileStream = File.Open(this.filePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
                this.reader = new StreamReader(this.fileStream);
            }

            var items = new List<IHistoryItem>();

            for (int i = 0; i < PROCESS_ROWS_FOR_STEP; i++)
            {
                if (this.reader.EndOfStream)
                {
                    this.AllDataAlreadyProvided = true;
                    break;
                }

                string row = this.reader.ReadLine();

                // The base stream position moves in buffer-sized reads, so the percentage can run
                // ahead of the lines actually parsed; reaching this point means the stream is not
                // at its end, so a zero length is not divided by.
                this.ProgressValue = $"Processing file progress {(float)this.reader.BaseStream.Position / this.reader.BaseStream.Length:P0}";
                this.ProgressChanged?.Invoke(ProgressValue);

                // Rows with no non-empty field starting with a digit are treated as headers and
                // skipped, wherever they appear in the file.
                if (string.IsNullOrEmpty(row) || this.RowIsHeader(row))
                {
                    continue;
                }

                row = row.Trim();
                IHistoryItem item = this.ParceRow(row);

                // A zero TicksLeft means no date or time was parsed, so the row cannot be placed
                // in time and is dropped.
                if (item is null || item.TicksLeft == 0)
                {
                    continue;
                }

                items.Add(item);
            }

            // An empty batch returns null, both at end of file and when every line in this batch
            // was skipped.
            if (!items.Any())
            {
                return null;
            }

            // Only the first and last items are compared, so the range covers every item when rows
            // are sorted by time in either direction.
            IHistoryItem minTimeItem = items.First();
            IHistoryItem maxTimeItem = items.Last();

            var parameters = new HistoryRequestParameters
            {
                FromTime = new DateTime(Math.Min(minTimeItem.TicksLeft, maxTimeItem.TicksLeft)),
                ToTime = new DateTime(Math.Max(minTimeItem.TicksLeft, maxTimeItem.TicksLeft) + this.ResultPeriod.Ticks), // for cover all values
            };

            // A one-tick period keeps the items as raw ticks; a multiplier such as 50 groups them
            // into 50-tick bars; any time-based period uses time aggregation.
            if (this.ResultPeriod.BasePeriod == BasePeriod.Tick) // tick
            {
                if (this.ResultPeriod.PeriodMultiplier == 1)
                {
                    parameters.Aggregation = new HistoryAggregationTick(this.ResultHistoryType);
                }
                else
                {
                    parameters.Aggregation = new HistoryAggregationTickBars(this.ResultPeriod.PeriodMultiplier, this.ResultHistoryType);
                }
            }
            else
            {
                parameters.Aggregation = new HistoryAggregationTime(this.ResultPeriod, this.ResultHistoryType);
            }

            return new HistoryHolder(items, parameters, 100);
        }

        public IList<SettingItem> Settings
        {
            get
            {
                // Every setting is hidden, so this list only round-trips the importer's state and
                // is not edited by the user directly.
                var settings = new List<SettingItem>();

                SettingItem parameter = new SettingItemString(nameof(this.FilePath), this.FilePath)
                {
                    VisibilityMode = VisibilityMode.NotVisible // do not displayed, it was set explicit
                };

                settings.Add(parameter);

                parameter = new SettingItemPeriod(nameof(this.ResultPeriod), this.ResultPeriod)
                {
                    VisibilityMode = VisibilityMode.NotVisible
                };

                settings.Add(parameter);

                // The history type is stored as its integer value, and the setter casts it back
                // the same way.
                parameter = new SettingItemInteger(nameof(this.ResultHistoryType), (int)this.ResultHistoryType)
                {
                    VisibilityMode = VisibilityMode.NotVisible
                };

                settings.Add(parameter);

                parameter = new SettingItemString(nameof(this.CurrentSeparator), this.CurrentSeparator)
                {
                    VisibilityMode = VisibilityMode.NotVisible
                };

                settings.Add(parameter);

                parameter = new SettingItemString(nameof(this.CurrentDateFormat), this.CurrentDateFormat)
                {
                    VisibilityMode = VisibilityMode.NotVisible
                };

                settings.Add(parameter);

                parameter = new SettingItemString(nameof(this.CurrentTimeFormat), this.CurrentTimeFormat)
                {
                    VisibilityMode = VisibilityMode.NotVisible
                };

                settings.Add(parameter);

                parameter = new SettingItemString(nameof(this.CurrentDateTimeFormat), this.CurrentDateTimeFormat)
                {
                    VisibilityMode = VisibilityMode.NotVisible
                };

                settings.Add(parameter);

                parameter = new SettingItemString(nameof(this.CurrentTimeZoneId), this.CurrentTimeZoneId)
                {
                    VisibilityMode = VisibilityMode.NotVisible
                };

                settings.Add(parameter);

                parameter = new SettingItemString(nameof(this.CurrentLocaleId), this.CurrentLocaleId)
                {
                    VisibilityMode = VisibilityMode.NotVisible
                };

                settings.Add(parameter);

                // The key does not match the property name, and the setter reads the same literal
                // key.
                parameter = new SettingItemBoolean("DateTimeInTheSameField", this.DateTimeInSepareteFields)
                {
                    VisibilityMode = VisibilityMode.NotVisible
                };

                settings.Add(parameter);

                return settings;
            }

            set
            {
                // Each value goes through its public setter, so every step raises events and may
                // rebuild the map.
                var map = new SettingsHolder(value);

                if (map.TryGetValue(nameof(this.FilePath), out SettingItem item))
                {
                    // FilePath is restored first, so the later setters work against a file whose
                    // column count is already known.
                    this.FilePath = item.Value as string;
                }

                if (map.TryGetValue(nameof(this.ResultPeriod), out item))
                {
                    // Each later setter rebuilds the map and keeps any chosen column indexes by
                    // position.
                    this.ResultPeriod = (Period)item.Value;
                }

                if (map.TryGetValue(nameof(this.ResultHistoryType), out item))
                {
                    this.ResultHistoryType = (HistoryType)(int)item.Value;
                }

                if (map.TryGetValue(nameof(this.CurrentSeparator), out item))
                {
                    this.CurrentSeparator = item.Value as string;
                }

                if (map.TryGetValue(nameof(this.CurrentDateFormat), out item))
                {
                    this.CurrentDateFormat = item.Value as string;
                }

                if (map.TryGetValue(nameof(this.CurrentTimeFormat), out item))
                {
                    this.CurrentTimeFormat = item.Value as string;
                }

                if (map.TryGetValue(nameof(this.CurrentDateTimeFormat), out item))
                {
                    this.CurrentDateTimeFormat = item.Value as string;
                }

                if (map.TryGetValue(nameof(this.CurrentTimeZoneId), out item))
                {
                    this.CurrentTimeZoneId = item.Value as string;
                }

                if (map.TryGetValue(nameof(this.CurrentLocaleId), out item))
                {
                    this.CurrentLocaleId = item.Value as string;
                }

                if (map.TryGetValue("DateTimeInTheSameField", out item))
                {
                    this.DateTimeInSepareteFields = (bool)item.Value;
                }
            }
        }

        /// <summary>
        /// Preprocess file to get header row, file columns count
        /// </summary>
        private void PreprocessFile()
        {
            try
            {
                // Both rows are reset, so a missing or unreadable file leaves no stale preview
                // data behind.
                this.firstDataRow = string.Empty;
                this.headerRow = string.Empty;

                if (File.Exists(this.FilePath) == false)
                {
                    this.FileIsExist = false;
                    return;
                }

                this.FileIsExist = true;

                using (var stream = File.Open(this.FilePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                using (var streamReader = new StreamReader(stream))
                {
                    var row = streamReader.ReadLine();

                    if (string.IsNullOrEmpty(row) == false)
                    {
                        // When the first line looks like a header, the second line becomes the
                        // preview row; otherwise the first line itself is the data row.
                        if (this.RowIsHeader(row))
                        {
                            this.headerRow = row;
                            this.firstDataRow = streamReader.ReadLine();
                        }
                        else
                        {
                            this.firstDataRow = row;
                        }

                        this.headerRow = this.headerRow.Trim();
                        this.firstDataRow = this.firstDataRow.Trim();
                    }
                }
            }
            catch (Exception ex)
            {
                // Any read failure is only logged; column data is still recomputed below from
                // whatever rows were set.
                Core.Instance.Loggers.Log(ex);
            }

            // Runs whether or not the file was read, so FileColumnsCount always matches the
            // current rows.
            this.UpdateFileColumsData();
        }

        /// <summary>
        /// Parse header row to get file columns count and columns names
        /// </summary>
        private void UpdateFileColumsData()
        {
            this.FileColumnsCount = 0;
            this.FileColumnsNames.Clear();

            bool headerRow = string.IsNullOrEmpty(this.headerRow) == false;

            if (headerRow)
            {
                // RemoveEmptyEntries drops empty names, so "Date;;Open" with ";" gives two columns
                // keyed 0 and 1.
                string[] fileColumns = this.headerRow.Split(new string[] { this.CurrentSeparator }, StringSplitOptions.RemoveEmptyEntries);

                this.FileColumnsCount = fileColumns.Length;

                for (int i = 0; i < this.FileColumnsCount; ++i)
                {
                    this.FileColumnsNames[i] = fileColumns[i];
                }
            }
            else if (string.IsNullOrEmpty(this.firstDataRow) == false)
            {
                // Without a header only the count is known; FileColumnsNames stays empty.
                string[] fileColumns = this.firstDataRow.Split(new string[] { this.CurrentSeparator }, StringSplitOptions.RemoveEmptyEntries);

                this.FileColumnsCount = fileColumns.Length;
            }
        }

        /// <summary>
        /// Parses row to create <see cref="HistoryItemBar"/> or <see cref="HistoryItemTick"/>
        /// </summary>
        /// <param name="row">Source row data</param>
        private IHistoryItem ParceRow(string row)
        {
            if (string.IsNullOrEmpty(row))
            {
                return null;
            }

            IHistoryItem result;

            // TICK1 with Last or DOM_Quotes gives a last-trade item, TICK1 with any other type
            // gives a bid/ask tick, and any other period gives a bar.
            if (this.ResultPeriod == Period.TICK1)
            {
                if (this.ResultHistoryType == HistoryType.DOM_Quotes || this.ResultHistoryType == HistoryType.Last)
                {
                    result = new HistoryItemLast();
                }
                else
                {
                    result = new HistoryItemTick();
                }
            }
            else
            {
                result = new HistoryItemBar();
            }

            // Unlike the header split, empty fields are kept here, so a column index refers to the
            // raw field position in the row.
            string[] data = row.Split(new string[] { this.CurrentSeparator }, StringSplitOptions.None);

            foreach (ParceColumnInfo item in this.ParceColumnsInfo)
            {
                // The flag is reset per parse, so it reflects only the row just parsed.
                item.ParsingError = false;

                if (item.Enabled)
                {
                    // Once a row has too few fields for one column, later columns are not parsed
                    // at all and their properties keep their default values.
                    if (data.Length <= item.ColumnIndex) break; // in row not enought data for all column, right need stop
                    string stringValue = data[item.ColumnIndex].Trim();

                    PropertyInfo pi = item.PropertyInfo;

                    if (pi != null && pi.CanWrite)
                    {
                        if (pi.PropertyType == typeof(double))
                        {
                            // NumberStyles.Float allows a sign, a decimal point, an exponent and
                            // surrounding spaces but not group separators, so "1,234.5" fails
                            // under the invariant culture.
                            if (double.TryParse(stringValue, NumberStyles.Float, this.currentLocale, out var doubleValue))
                            {
                                pi.SetValue(result, doubleValue);
                            }
                            else
                            {
                                item.ParsingError = true;
                            }
                        }
                        else if (pi.PropertyType == typeof(long))
                        {
                            if (pi.Name == nameof(result.TicksLeft))
                            {
                                // In the two-column layout, the Date and Time columns both target
                                // TicksLeft and add to it from zero, so their order in the map
                                // does not matter.
                                if (this.DateTimeInSepareteFields) // if date time stored in different colomns
                                {
                                    if (item.Label == "Time")
                                    {
                                        if (DateTime.TryParseExact(stringValue, this.CurrentTimeFormat, this.currentLocale, DateTimeStyles.None, out var time))
                                        {
                                            var ticks = (long)pi.GetValue(result);
                                            // Only the time of day is added, for example
                                            // "09:30:00" adds 9.5 hours of ticks to the date's
                                            // midnight value.
                                            ticks += time.TimeOfDay.Ticks;
                                            pi.SetValue(result, ticks);
                                        }
                                        else
                                        {
                                            item.ParsingError = true;
                                        }
                                    }
                                    else
                                    {
                                        if (DateTime.TryParseExact(stringValue, this.CurrentDateFormat, this.currentLocale, DateTimeStyles.None, out var date))
                                        {
                                            var ticks = (long)pi.GetValue(result);
                                            // The date format has no time part, so this adds the
                                            // ticks of midnight of that day.
                                            ticks += date.Ticks;
                                            pi.SetValue(result, ticks);
                                        }
                                        else
                                        {
                                            item.ParsingError = true;
                                        }
                                    }
                                }
                                else
                                {
                                    if (DateTime.TryParseExact(stringValue, this.CurrentDateTimeFormat, this.currentLocale, DateTimeStyles.None, out var time))
                                    {
                                        pi.SetValue(result, time.Ticks);
                                    }
                                    else
                                    {
                                        item.ParsingError = true;
                                    }
                                }
                            }
                            else
                            {
                                // NumberStyles.None accepts digits only, so a sign, spaces or a
                                // decimal point make the column fail.
                                if (long.TryParse(stringValue, NumberStyles.None, this.currentLocale, out var longValue))
                                {
                                    pi.SetValue(result, longValue);
                                }
                                else
                                {
                                    item.ParsingError = true;
                                }
                            }
                        }
                    }
                }
            }

            // The parsed ticks are treated as clock time in the chosen zone; for a zone at UTC+2,
            // 12:00 in the file is stored as 10:00 UTC.
            if (result.TicksLeft != 0L && this.CurrentTimeZoneId != TimeZoneInfo.Utc.Id) // conver to UTC
            {
                var toTimeZone = TimeZoneInfo.FindSystemTimeZoneById(this.CurrentTimeZoneId);

                if (toTimeZone != null)
                {
                    DateTime input = new DateTime(result.TicksLeft, DateTimeKind.Unspecified);
                    input = TimeZoneInfo.ConvertTimeToUtc(input, toTimeZone);
                    result.TicksLeft = input.Ticks;
                }
            }

            return result;
        }

        /// <summary>
        /// Checks if row is file header
        /// </summary>
        private bool RowIsHeader(string row)
        {
            // A row counts as a header when no non-empty field starts with a digit; fields
            // starting with '-' or '+' count as non-digit, and a row of only separators counts as
            // a header.
            return !row.Split(new string[] { this.CurrentSeparator }, StringSplitOptions.RemoveEmptyEntries).Any(x => char.IsDigit(x[0]));
        }

        /// <summary>
        /// Creates default fields maps. May be called automaticaly.
        /// </summary>
        private void GetDefaultFieldsMap()
        {
            var newParceColumnInfos = new List<ParceColumnInfo>();
            int index = 0;

            // The date columns come first and are added with AllowChangeEnability set to false, so
            // value columns start at index 1 or 2 depending on the layout.
            if (this.DateTimeInSepareteFields)
            {
                PropertyInfo dateInfo = typeof(HistoryItemLast).GetProperty(nameof(IHistoryItem.TicksLeft), BindingFlags.Public | BindingFlags.Instance);

                if (dateInfo != null && dateInfo.CanWrite) this.AddPropInfo(newParceColumnInfos, index++, dateInfo, "Date", false);

                dateInfo = typeof(HistoryItemLast).GetProperty(nameof(IHistoryItem.TicksLeft), BindingFlags.Public | BindingFlags.Instance);

                if (dateInfo != null && dateInfo.CanWrite) this.AddPropInfo(newParceColumnInfos, index++, dateInfo, "Time", false);
            }
            else
            {
                PropertyInfo dateInfo = typeof(HistoryItemLast).GetProperty(nameof(IHistoryItem.TicksLeft), BindingFlags.Public | BindingFlags.Instance);

                if (dateInfo != null && dateInfo.CanWrite) this.AddPropInfo(newParceColumnInfos, index++, dateInfo, "Date/Time", false);
            }

            // The value columns follow the same choice as ParceRow: Price and Volume for Last,
            // Price alone for DOM_Quotes, Ask/AskSize/Bid/BidSize for other tick types, and OHLC,
            // Volume and Ticks for bars.
            if (this.ResultPeriod == Period.TICK1)
            {
                if (this.ResultHistoryType == HistoryType.Last)
                {
                    PropertyInfo priceInfo = typeof(HistoryItemLast).GetProperty(nameof(HistoryItemLast.Price), BindingFlags.Public | BindingFlags.Instance);

                    if (priceInfo != null && priceInfo.CanWrite) this.AddPropInfo(newParceColumnInfos, index++, priceInfo);

                    priceInfo = typeof(HistoryItemLast).GetProperty(nameof(HistoryItemLast.Volume), BindingFlags.Public | BindingFlags.Instance);

                    if (priceInfo != null && priceInfo.CanWrite) this.AddPropInfo(newParceColumnInfos, index++, priceInfo);
                }
                else if (this.ResultHistoryType == HistoryType.DOM_Quotes)
                {
                    PropertyInfo priceInfo = typeof(HistoryItemLast).GetProperty(nameof(HistoryItemLast.Price), BindingFlags.Public | BindingFlags.Instance);

                    if (priceInfo != null && priceInfo.CanWrite) this.AddPropInfo(newParceColumnInfos, index++, priceInfo);
                }
                else
                {
                    PropertyInfo priceInfo = typeof(HistoryItemTick).GetProperty(nameof(HistoryItemTick.Ask), BindingFlags.Public | BindingFlags.Instance);

                    if (priceInfo != null && priceInfo.CanWrite) this.AddPropInfo(newParceColumnInfos, index++, priceInfo);

                    priceInfo = typeof(HistoryItemTick).GetProperty(nameof(HistoryItemTick.AskSize), BindingFlags.Public | BindingFlags.Instance);

                    if (priceInfo != null && priceInfo.CanWrite) this.AddPropInfo(newParceColumnInfos, index++, priceInfo, "Ask size");

                    priceInfo = typeof(HistoryItemTick).GetProperty(nameof(HistoryItemTick.Bid), BindingFlags.Public | BindingFlags.Instance);

                    if (priceInfo != null && priceInfo.CanWrite) this.AddPropInfo(newParceColumnInfos, index++, priceInfo);

                    priceInfo = typeof(HistoryItemTick).GetProperty(nameof(HistoryItemTick.BidSize), BindingFlags.Public | BindingFlags.Instance);

                    if (priceInfo != null && priceInfo.CanWrite) this.AddPropInfo(newParceColumnInfos, index++, priceInfo, "Bid size");
                }
            }
            else
            {
                PropertyInfo open = typeof(HistoryItemBar).GetProperty(nameof(HistoryItemBar.Open), BindingFlags.Public | BindingFlags.Instance);

                if (open != null && open.CanWrite) this.AddPropInfo(newParceColumnInfos, index++, open);

                open = typeof(HistoryItemBar).GetProperty(nameof(HistoryItemBar.High), BindingFlags.Public | BindingFlags.Instance);

                if (open != null && open.CanWrite) this.AddPropInfo(newParceColumnInfos, index++, open);

                open = typeof(HistoryItemBar).GetProperty(nameof(HistoryItemBar.Low), BindingFlags.Public | BindingFlags.Instance);

                if (open != null && open.CanWrite) this.AddPropInfo(newParceColumnInfos, index++, open);

                open = typeof(HistoryItemBar).GetProperty(nameof(HistoryItemBar.Close), BindingFlags.Public | BindingFlags.Instance);

                if (open != null && open.CanWrite) this.AddPropInfo(newParceColumnInfos, index++, open);

                open = typeof(HistoryItemBar).GetProperty(nameof(HistoryItemBar.Volume), BindingFlags.Public | BindingFlags.Instance);

                if (open != null && open.CanWrite) this.AddPropInfo(newParceColumnInfos, index++, open);

                open = typeof(HistoryItemBar).GetProperty(nameof(HistoryItemBar.Ticks), BindingFlags.Public | BindingFlags.Instance);

                if (open != null && open.CanWrite) this.AddPropInfo(newParceColumnInfos, index++, open);
            }

            // Column indexes the user already picked are copied by list position, so a rebuilt map
            // of a different type inherits choices slot by slot; -1 marks a slot that had no
            // column to point to and is not copied.
            int minConfigureGuardIndex = Math.Min(this.ParceColumnsInfo.Count, newParceColumnInfos.Count);
            for (int i = 0; i < minConfigureGuardIndex; i++)
            {
                if (this.ParceColumnsInfo[i].ColumnIndex != -1)
                {
                    // The new entries have no subscribers yet, so this assignment raises no
                    // preview update.
                    newParceColumnInfos[i].ColumnIndex = this.ParceColumnsInfo[i].ColumnIndex;
                }
            }

            // Handlers on the old entries are removed before they are discarded, so only the
            // current entries trigger preview updates when the user changes their index or enabled
            // state.
            this.ParceColumnsInfo.ForEach(x => x.IndexChanged -= OnUpdatePreview);
            this.ParceColumnsInfo.Clear();
            this.ParceColumnsInfo.AddRange(newParceColumnInfos);
            this.ParceColumnsInfo.ForEach(x => x.IndexChanged += OnUpdatePreview);
        }

        private void AddPropInfo(List<ParceColumnInfo> newParceColumnInfos, int index, PropertyInfo propertyInfo, string customLabel = null, bool allowChangeEnability = true)
        {
            // A slot is enabled only when the file has a column at its position, and its index is
            // clamped to the last column; with three file columns, slot 3 is disabled and points
            // at column 2, and with zero columns every slot gets -1.
            newParceColumnInfos.Add(new ParceColumnInfo
            {
                AllowChangeEnability = allowChangeEnability,
                Enabled = index < this.FileColumnsCount,
                ColumnIndex = Math.Min(index, FileColumnsCount - 1),
                PropertyInfo = propertyInfo,
                Label = customLabel ?? propertyInfo.Name
            });
        }

        private void OnUpdatePreview()
        {
            // The parser never rebuilds previews itself; the listener is expected to call
            // GetPreviewData.
            this.PreviewNeedUpdate?.Invoke();
        }

        /// <summary>
        /// Event raised when progress value is changed
        /// </summary>
        public event Action<string> ProgressChanged;

        /// <summary>
        /// Gets current progress value
        /// </summary>
        public string ProgressValue { get; private set; }

        /// <summary>
        /// Disposes resources
        /// </summary>
        public void Dispose()
        {
            // Both are null until GetHistory has run, so disposing an importer that only previewed
            // a file does nothing.
            if (this.reader != null)
            {
                this.reader.Close();
                this.reader.Dispose();
            }

            if (this.fileStream != null)
            {
                this.fileStream.Close();
                this.fileStream.Dispose();
            }
        }
    }
}
