namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    using System;
    using System.Collections.Generic;
    using System.Drawing;
    using System.Linq;
    using BusinessLayer;
    using BusinessLayer.Utils;
    using BusinessLayer.Utils.Sounds;
    using PresentationLayer.Plugins;
    using PresentationLayer.Plugins.Abstractions.CustomActions;
    using PresentationLayer.Plugins.Abstractions.CustomActions.AlertMonitors;
    using PresentationLayer.Plugins.Abstractions.CustomActions.Models;
    using PresentationLayer.Plugins.Abstractions.Expressions;
    using PresentationLayer.Plugins.Extensions;
    using TradingPlatform.BusinessLayer.Chart;

    /// <summary>
    /// An alert horizontal line.
    /// </summary>
    public class AlertHorizontalLineDataCacheTool : HorizontalLineDataCacheTool
    {
        /// <summary>
        /// Setting names are the keys for saved and edited settings, so renaming one stops values
        /// saved under the old name from loading.
        /// </summary>
        private const string LocalizationGroup = "Chart tools";
        private const string BaseLineSettingName = "Line";
        private const string LineOptionsSettingName = "AlertLine";
        private const string LineOptionsTextKey = "Line";
        private const string EnabledSettingName = "Enabled";
        private const string PriceSettingName = "Price";
        private const string LabelPositionSettingName = "LabelPosition";
        private const string LabelPositionSelectedItemText = "Position";
        private const string FirstLabelPositionText = "Left";
        private const string SecondLabelPositionText = "Right";
        private const string LabelPositionTextKey = "Label position";
        private const string CrossTextKey = "Cross";
        private const string CrossAboveTextKey = "Cross above";
        private const string CrossBelowTextKey = "Cross below";
        private const string CrossTypeSettingName = "CrossType";
        private const string CrossTypeTextKey = "Condition";
        private const string AfterExecutionActionSettingName = "AfterExecutionAction";
        private const string AfterExecutionActionTextKey = "After execution";
        private const string AlertTextSettingName = "AlertText";
        private const string AlertTextTextKey = "Alert text";
        private const string AlertMonitorIdSettingName = "AlertMonitorId";
        private const string AlertIdSettingName = "AlertId";
        private const string AlertTextPrefix = "Price ";
        private const string AlertTextSuffix = " reached";
        private const string AlertNamePrefix = "Alert: ";
        private const string AlertTextSeparator = ". ";

        /// <summary>
        /// The value that corresponds to the current alert price is not specified.
        /// </summary>
        private double currentAlertPriceValue = double.NaN;

        /// <summary>
        /// The display setting.
        /// </summary>
        private bool enabled;

        /// <summary>
        /// The identifier for the alert monitor.
        /// </summary>
        private string alertMonitorId;

        /// <summary>
        /// The price alert monitor.
        /// </summary>
        private IPriceAlertMonitor alertMonitor;

        /// <summary>
        /// The alert text.
        /// </summary>
        private string alertText;

        /// <summary>
        /// The type of the cross.
        /// </summary>
        private AlertHorizontalLineCrossType crossType;

        /// <summary>
        /// The label position side.
        /// </summary>
        private AlertHorizontalLineLabelPositionSide labelPositionSide;

        /// <summary>
        /// The action at the end of all operations with the alert.
        /// </summary>
        private AlertMonitorAfterExecutionAction afterExecutionAction;

        /// <summary>
        /// Indicator storage; for every indicator store the dictionary, where the key is a number of the indicator buffer and the value is the last value of the indicator buffer.
        /// </summary>
        private Dictionary<Indicator, Dictionary<int, double>> indicatorStorage;

        /// <summary>
        /// The color of the line.
        /// </summary>
        private Color lineColor;

        /// <summary>
        /// The value indicating whether the working has been completed, the tool is created, and the background activity can be launched.
        /// </summary>
        private bool backgroundActivityIsPossible;

        /// <summary>
        /// The value indicating whether the alert monitor processing is in progress now.
        /// </summary>
        private bool isAlertMonitorProcessingNow;

        /// <summary>
        /// Initializes a new instance of the <see cref="AlertHorizontalLineDataCacheTool"/> class.
        /// </summary>
        public AlertHorizontalLineDataCacheTool()
        {
            // Runs before any monitor is attached, so AlertMonitor is null and the setter only
            // stores the value.
            this.Enabled = true;
            this.CrossType = AlertHorizontalLineCrossType.Cross;
            this.AfterExecutionAction = AlertMonitorAfterExecutionAction.Disable;
            this.LabelPositionSide = AlertHorizontalLineLabelPositionSide.Right;
            this.currentAlertPriceValue = double.NaN;
            this.indicatorStorage = new Dictionary<Indicator, Dictionary<int, double>>();
        }

        /// <summary>
        /// Gets or sets a value indicating whether this object is enabled; otherwise, <c>false</c>.
        /// </summary>
        public bool Enabled
        {
            get => this.enabled;
            set
            {
                // The early return also ends the loop between this setter and
                // AlertMonitor_Updated. A status change sets Enabled, and the setter then finds
                // the value already matches and does nothing more.
                if (this.enabled == value)
                    return;

                this.enabled = value;

                // When disabled, the stored indicator values are dropped. Otherwise a quote after
                // resuming would be compared with a value from before the pause and could report a
                // cross that happened while paused.
                if (!this.enabled)
                {
                    // cache will be refilled when alert monitor's status is changed from paused to started
                    this.currentAlertPriceValue = double.NaN;
                    this.indicatorStorage = new Dictionary<Indicator, Dictionary<int, double>>();
                }

                if (this.AlertMonitor == null)
                    return;

                // Start and Pause are called only when the monitor's status differs from the
                // wanted state, so a change that came from the monitor itself is not sent back to
                // it.
                if (this.Enabled && this.AlertMonitor.Status != AlertMonitorStatus.Active)
                    this.AlertMonitor.Start();

                if (!this.Enabled && this.AlertMonitor.Status == AlertMonitorStatus.Active)
                    this.AlertMonitor.Pause();
            }
        }

        /// <summary>
        /// Gets or sets the identifier for the current alert.
        /// </summary>
        public string AlertMonitorId
        {
            get => this.alertMonitorId;
            // Each assignment resolves the monitor again from the application's alert list. Null
            // or empty detaches nothing and leaves the current monitor in place.
            internal set
            {
                this.alertMonitorId = value;
                this.GetAlertMonitor();
            }
        }

        /// <summary>
        /// Gets or sets the price alert monitor.
        /// </summary>
        /// <value>
        /// The alert monitor.
        /// </value>
        private IPriceAlertMonitor AlertMonitor
        {
            get => this.alertMonitor;
            set
            {
                // The handler is removed from the old monitor before the replacement, so a
                // replaced or cleared monitor can no longer change Enabled on this tool.
                if (this.alertMonitor != null)
                    this.alertMonitor.Updated -= this.AlertMonitor_Updated;

                this.alertMonitor = value;

                if (this.alertMonitor != null)
                    this.alertMonitor.Updated += this.AlertMonitor_Updated;
            }
        }

        /// <summary>
        /// Gets a value indicating whether presence of this setting allows availability on all windows
        /// </summary>
        public override bool SupportGlobalAvailability => true;

        /// <summary>
        /// Gets a value indicating whether force availability on all windows
        /// </summary>
        public override bool ForceGlobalAvailability => this.WinNum == 0;

        /// <summary>
        /// Gets a value indicating whether availability on all windows can be changed by user or not
        /// </summary>
        public override bool CanChangeAvailability => this.WinNum != 0;

        /// <summary>
        /// Gets or sets the alert text.
        /// </summary>
        public string AlertText
        {
            get => this.alertText;
            set => this.alertText = value;
        }

        /// <summary>
        /// Gets or sets the price.
        /// </summary>
        public double Price
        {
            // The price is the second coordinate of the first point. A horizontal line has a
            // single price.
            get => this.Points[0][1];
            set => this.Points[0][1] = value;
        }

        /// <summary>
        /// Gets or sets the type of the cross.
        /// </summary>
        public AlertHorizontalLineCrossType CrossType
        {
            get => this.crossType;
            set => this.crossType = value;
        }

        /// <summary>
        /// Gets or sets the label position side.
        /// </summary>
        public AlertHorizontalLineLabelPositionSide LabelPositionSide
        {
            get => this.labelPositionSide;

            set
            {
                this.labelPositionSide = value;

                if (value == AlertHorizontalLineLabelPositionSide.Right)
                    this.LabelAlignment = LineLabelPosition.TopRight;
                else
                    this.LabelAlignment = LineLabelPosition.TopLeft;
            }
        }

        /// <summary>
        /// Gets or sets the action at the end of all operations with the alert.
        /// </summary>
        public AlertMonitorAfterExecutionAction AfterExecutionAction
        {
            get => this.afterExecutionAction;
            set => this.afterExecutionAction = value;
        }

        /// <summary>
        /// Gets or sets the color of the line.
        /// </summary>
        /// <value>
        /// The color of the line.
        /// </value>
        public Color LineColor
        {
            get => this.lineColor;
            private set => this.lineColor = value;
        }

        /// <summary>
        /// Gets type of the tool.
        /// </summary>
        /// <value>The type of the tool.</value>
        public const DrawingType DrawingID = DrawingType.AlertHorizontalLine;

        public override DrawingType Type => DrawingID;

        /// <summary>
        /// Gets a value indicating whether the alert monitor processing is in progress now.
        /// </summary>
        /// <value>
        /// <c>true</c> if the alert monitor processing is in progress now; otherwise, <c>false</c>.
        /// </value>
        public bool IsAlertMonitorProcessingNow
        {
            get => this.isAlertMonitorProcessingNow;
            private set => this.isAlertMonitorProcessingNow = value;
        }

        /// <summary>
        /// Set the primary properties and initializes the tool
        /// </summary>
        protected override void InitBlock()
        {
            base.InitBlock();

            // Left ray
            this.LeftRay = true;

            // Line Options
            this.Style = LineStyle.Dash;
            this.StyleRay = LineStyle.Dash;
        }

        /// <summary>
        /// Creates a new object that is a copy of the current instance.
        /// </summary>
        /// <returns>
        /// A new object that is a copy of this instance.
        /// </returns>
        public override object Clone()
        {
            object value = base.Clone();

            // The copy must not share the source's alert. Deleting or editing the copy would
            // otherwise act on the original's monitor. With the id cleared, the copy's Init
            // creates a new alert.
            if (value is AlertHorizontalLineDataCacheTool alertHorizontalLineDataCacheTool)
            {
                alertHorizontalLineDataCacheTool.AlertMonitor = null;
                alertHorizontalLineDataCacheTool.AlertMonitorId = null;
            }

            return value;
        }

        /// <summary>
        /// Called when the theme is changed.
        /// </summary>
        /// <param name="applyToTable">
        /// If set to <c>true</c> will be applied for exist in table.
        /// </param>
        /// <remarks>This method is always called before the load method</remarks>
        public override void ThemeChanged(bool applyToTable)
        {
            base.ThemeChanged(applyToTable);

            // Line Options
            this.LineColor = Application.Instance.Themes.SelectedTheme.AccentColor;
        }

        /// <summary>
        /// Quick access settings.
        /// </summary>
        /// <value>
        /// The quick access settings.
        /// </value>
        public override IList<SettingItem> ContextSettings
        {
            get
            {
                // The base "Line" item is replaced by "AlertLine", which carries LineColor instead
                // of the base line settings.
                var allSetting = base.ContextSettings;
                allSetting.Remove(allSetting.GetItemByName(BaseLineSettingName));

                var value = new LineOptions
                {
                    Color = this.LineColor,
                    Width = this.Width,
                    Enabled = true,
                    LineStyle = this.Style,
                    WithCheckBox = false,
                };

                allSetting.Add(
                    new SettingItemLineOptions(LineOptionsSettingName, value, 30)
                    {
                        Text = loc._(LineOptionsTextKey, null, LocalizationGroup)
                    });

                return allSetting;
            }

            set
            {
                base.ContextSettings = value;

                var settings = new SettingsHolder(value);

                if (settings.TryGetValue(LineOptionsSettingName, out var item))
                {
                    if (item is SettingItemLineOptions lineOptions && lineOptions.Value is LineOptions lineOptionsValue)
                    {
                        // One line style is applied to both the line and its ray, so they always
                        // look the same.
                        this.LineColor = lineOptionsValue.Color;
                        this.Style = lineOptionsValue.LineStyle;
                        this.StyleRay = lineOptionsValue.LineStyle;
                        this.Width = lineOptionsValue.Width;
                    }
                }

                this.SettingsChanged();
            }
        }

        /// <summary>
        /// Gets or sets the settings.
        /// </summary>
        /// <value>The settings.</value>
        public override IList<SettingItem> Settings
        {
            get
            {
                var settings = base.Settings;

                // Inherited items are shown only in the category view. The items added below are
                // the ones edited directly.
                foreach (var settingItem in settings)
                    settingItem.VisibilityMode = VisibilityMode.CategoryOnly;

                settings.Add(
                    new SettingItemBooleanSwitcher(EnabledSettingName, this.Enabled, 0)
                    {
                        Text = loc._(EnabledSettingName, null, LocalizationGroup)
                    });

                var step = 0.00001; // default minimal step
                int precision = 5; // default precision
                var price = this.Price;
                // A fictitious symbol has no usable tick size, so the default step and precision
                // of 5 decimals are kept.
                if (this.Symbol != null && this.Symbol.State != BusinessObjectState.Fake)
                {
                    step = this.Symbol.TickSize;
                    // The shown price is snapped to the tick grid so the editor starts on a valid
                    // step. The stored price is not changed here.
                    price = this.Symbol.RoundPriceToTickSize(this.Price, double.NaN);
                    precision = CoreMath.GetValuePrecision((decimal)this.Symbol.TickSize);
                }

                settings.Add(
                    new SettingItemDouble(PriceSettingName, price, 5)
                    {
                        Text = loc._(PriceSettingName, null, LocalizationGroup),
                        Increment = step,
                        DecimalPlaces = precision
                    });

                // Item values 0 and 1 are cast back to AlertHorizontalLineLabelPositionSide by the
                // setter, so they must keep matching that enum.
                settings.Add(
                    new SettingItemSelectorLocalized(
                        LabelPositionSettingName,
                        new SelectItem(LabelPositionSelectedItemText, (int)this.LabelPositionSide),
                        new List<SelectItem>
                        {
                            new SelectItem(FirstLabelPositionText, 0),
                            new SelectItem(SecondLabelPositionText, 1),
                        },
                        0)
                    {
                        Text = loc._(LabelPositionTextKey, null, LocalizationGroup)
                    });

                // Values 1, 2 and 3 are cast back to AlertHorizontalLineCrossType by the setter,
                // so they must keep matching that enum. GetItemByValue looks up the current type
                // by these numbers.
                var items = new List<SelectItem>()
                {
                    new SelectItem(loc._(CrossTextKey, null, LocalizationGroup), 1),
                    new SelectItem(loc._(CrossAboveTextKey, null, LocalizationGroup), 2),
                    new SelectItem(loc._(CrossBelowTextKey, null, LocalizationGroup), 3),
                };

                settings.Add(
                    new SettingItemSelectorLocalized(
                        CrossTypeSettingName,
                        items.GetItemByValue((int)this.CrossType),
                        items, 10)
                    {
                        Text = loc._(CrossTypeTextKey, null, LocalizationGroup)
                    });

                // Convert to SelectItem with descriptions as texts
                var availableComponentTreeNodes = Enum.GetValues<AlertMonitorAfterExecutionAction>().Select(a => new SelectItem(a.GetDescription(), (int)a)).ToList();
                var afterExecutionActionSelectorSetting =
                    new SettingItemSelectorLocalized(
                        AfterExecutionActionSettingName,
                        availableComponentTreeNodes.GetItemByValue((int)this.AfterExecutionAction),
                        availableComponentTreeNodes, 15)
                    {
                        Text = loc._(AfterExecutionActionTextKey, null, LocalizationGroup)
                    };

                settings.Add(afterExecutionActionSelectorSetting);
                settings.Add(
                    new SettingItemString(AlertTextSettingName, this.AlertText, 25)
                    {
                        Text = loc._(AlertTextTextKey, null, LocalizationGroup)
                    });

                var value = new LineOptions
                {
                    Color = this.LineColor,
                    Width = this.Width,
                    Enabled = true,
                    LineStyle = this.Style,
                    WithCheckBox = false,
                };

                settings.Add(
                    new SettingItemLineOptions(LineOptionsSettingName, value, 30)
                    {
                        Text = loc._(LineOptionsTextKey, null, LocalizationGroup)
                    });

                // The monitor id is saved with the settings so a restored line reattaches to its
                // existing alert instead of creating a new one.
                settings.Add(
                    new SettingItemString(AlertMonitorIdSettingName, this.AlertMonitorId, 0)
                    {
                        VisibilityMode = VisibilityMode.CategoryOnly,
                    });

                return settings;
            }

            set
            {
                base.Settings = value;

                // Enabled is applied first. When it turns true, the attached monitor is started
                // before the other values are sent to it.
                SettingItem item = value.GetItemByName(EnabledSettingName);
                if (item != null)
                    this.Enabled = (bool)item.Value;

                item = value.GetItemByName(PriceSettingName);
                if (item != null)
                    this.Price = (double)item.Value;

                item = value.GetItemByName(CrossTypeSettingName);
                if (item != null)
                    this.CrossType = (AlertHorizontalLineCrossType)(int)((SelectItem)item.Value).Value;

                item = value.GetItemByName(LabelPositionSettingName);
                if (item != null)
                    this.LabelPositionSide = (AlertHorizontalLineLabelPositionSide)(int)((SelectItem)item.Value).Value;

                item = value.GetItemByName(AfterExecutionActionSettingName);
                if (item != null)
                    this.AfterExecutionAction = (AlertMonitorAfterExecutionAction)(int)((SelectItem)item.Value).Value;

                item = value.GetItemByName(AlertTextSettingName);
                if (item != null)
                    this.AlertText = (string)item.Value;

                // Line options
                var settings = new SettingsHolder(value);
                // Either the "AlertLine" or the base "Line" item is accepted. The first one found
                // wins.
                if (settings.TryGetValue(LineOptionsSettingName, out var item1) || settings.TryGetValue(BaseLineSettingName, out item1))
                {
                    if (item1 is SettingItemLineOptions lineOptions && lineOptions.Value is LineOptions lineOptionsValue)
                    {
                        this.LineColor = lineOptionsValue.Color;
                        this.Style = lineOptionsValue.LineStyle;
                        this.StyleRay = lineOptionsValue.LineStyle;
                        this.Width = lineOptionsValue.Width;
                    }
                }

                // This is read before the id is reassigned. Only a monitor that was already
                // attached before this call is edited, so loading settings into a new tool does
                // not push an edit.
                bool alertMonitorIsNotNull = this.AlertMonitor != null;
                // "AlertId" takes precedence. Without it, the id falls back to "AlertMonitorId",
                // then to the current id.
                if (value.TryGetValue(AlertIdSettingName, out string alertMonitorId))
                {
                    this.AlertMonitorId = alertMonitorId;
                }
                else
                {
                    this.AlertMonitorId = value.GetValueOrDefault(this.AlertMonitorId, AlertMonitorIdSettingName);
                }

                if (alertMonitorIsNotNull)
                {
                    // update alert when settings value changes occurs
                    this.UpdateAlertMonitor();
                }

                this.SettingsChanged();
            }
        }

        /// <summary>
        /// Gets or sets the default setting.
        /// </summary>
        /// <value>The default setting.</value>
        public override IList<SettingItem> DefaultSetting
        {
            get
            {
                // Per-instance values are removed so a saved default never carries one line's
                // price, on/off state or alert id into a new line.
                var defaultSetting = base.DefaultSetting;
                var item = defaultSetting.GetItemByName(EnabledSettingName);
                if (item != null)
                    defaultSetting.Remove(item);

                item = defaultSetting.GetItemByName(PriceSettingName);
                if (item != null)
                    defaultSetting.Remove(item);

                item = defaultSetting.GetItemByName(AlertIdSettingName);
                if (item != null)
                    defaultSetting.Remove(item);

                item = defaultSetting.GetItemByName(AlertMonitorIdSettingName);
                if (item != null)
                    defaultSetting.Remove(item);

                return defaultSetting;
            }
        }

        /// <summary>
        /// Validates alert for specified symbol.
        /// </summary>
        /// <param name="symbol">The symbol.</param>
        /// <returns><c>true</c> if alert price rule met.</returns>
        public bool Validate(Symbol symbol)
        {
            // Only an enabled line on the given symbol takes part in checks.
            return this.Enabled && this.Symbol == symbol;
        }

        /// <summary>
        /// Updates the horizontal line parameters on the basis of the parameters of the alert monitor.
        /// </summary>
        /// <param name="priceAlertMonitor">The alert monitor.</param>
        public void Update(IPriceAlertMonitor priceAlertMonitor)
        {
            // Copies state from the monitor into the line. Enabled is set last and from the
            // monitor's own status, so its setter finds the status already matching and neither
            // starts nor pauses the monitor.
            this.Price = priceAlertMonitor.Price;
            // Any condition other than CrossAbove or CrossBelow is shown as a plain cross.
            this.CrossType = priceAlertMonitor.Condition switch
            {
                ExpressionOperandCondition.CrossAbove => AlertHorizontalLineCrossType.CrossAbove,
                ExpressionOperandCondition.CrossBelow => AlertHorizontalLineCrossType.CrossBelow,
                _ => AlertHorizontalLineCrossType.Cross,
            };
            this.AfterExecutionAction = priceAlertMonitor.AfterExecutionAction;
            this.AlertText = priceAlertMonitor.NotificationText;
            this.Enabled = priceAlertMonitor.Status == AlertMonitorStatus.Active;
        }

        /// <summary>
        /// Processes the specified data.
        /// </summary>
        /// <param name="price">The data.</param>
        /// <param name="chart">The chart.</param>
        /// <param name="symbol">The symbol.</param>
        /// <param name="alertText">The alert text.</param>
        /// <param name="alertName">The alert name.</param>
        /// <returns>The value indicating whether the conditions described in the tool settings are fulfilled.</returns>
        public bool ProcessQuote(double price, Chart chart, Symbol symbol, out string alertText, out string alertName)
        {
            var lastValue = this.Price;
            var actualCrossType = AlertHorizontalLineCrossType.Cross;
            var result = false;
            alertText = null;
            alertName = null;

            // A line whose window index is not in the chart never fires.
            if (chart.Windows.Length <= this.WinNum)
                return result;

            foreach (var indicatorRenderer in ((ChartWindow)chart.Windows[this.WinNum]).IndicatorStorageRenderer.Indicators)
            {
                if (!indicatorRenderer.Visible)
                    continue;

                for (int i = 0; i < indicatorRenderer.Indicator.LinesSeries.Length; i++)
                {
                    // Reads the latest value of line series i.
                    var indicatorValue = indicatorRenderer.Indicator.GetValue(0, i);

                    var previousIndicatorValue = double.NaN;
                    if (this.indicatorStorage.TryGetValue(indicatorRenderer.Indicator, out var indicatorDictionary) && indicatorDictionary.TryGetValue(i, out var indicatorBufferValue))
                        previousIndicatorValue = indicatorBufferValue;

                    // With no previous value there is no cross. The first quote after creation, a
                    // re-enable or a new indicator only seeds the storage.
                    if (!previousIndicatorValue.IsNanOrDefault())
                    {
                        // Touching counts as crossing. With the line at 100, a move from 99.5 to
                        // 100 is CrossAbove, and a move from 100.5 to 100 is CrossBelow. Staying
                        // exactly on 100 is neither.
                        if (previousIndicatorValue < lastValue && indicatorValue >= lastValue)
                            actualCrossType = AlertHorizontalLineCrossType.CrossAbove;
                        else if (previousIndicatorValue > lastValue && indicatorValue <= lastValue)
                            actualCrossType = AlertHorizontalLineCrossType.CrossBelow;
                    }

                    // The current value is stored whether or not a cross is found, so the next
                    // quote compares against it.
                    if (!this.indicatorStorage.ContainsKey(indicatorRenderer.Indicator))
                        this.indicatorStorage[indicatorRenderer.Indicator] = new Dictionary<int, double>();
                    this.indicatorStorage[indicatorRenderer.Indicator][i] = indicatorValue;

                    switch (this.CrossType)
                    {
                        case AlertHorizontalLineCrossType.Cross:
                            result = actualCrossType == AlertHorizontalLineCrossType.CrossAbove || actualCrossType == AlertHorizontalLineCrossType.CrossBelow;
                            break;
                        case AlertHorizontalLineCrossType.CrossAbove:
                            result = actualCrossType == AlertHorizontalLineCrossType.CrossAbove;
                            break;
                        case AlertHorizontalLineCrossType.CrossBelow:
                            result = actualCrossType == AlertHorizontalLineCrossType.CrossBelow;
                            break;
                    }

                    if (result)
                    {
                        // The alert text uses the indicator value that crossed, formatted by the
                        // symbol, not the line price.
                        alertText = AlertTextPrefix + symbol.FormatPrice(indicatorValue) + AlertTextSuffix;
                        alertName = AlertNamePrefix + indicatorRenderer.Indicator.Name;
                        break;
                    }
                }

                if (result)
                    break;
            }

            // The user's text is appended after a separator only when a cross fired and the text
            // is not empty.
            if (result && !string.IsNullOrEmpty(this.AlertText))
                alertText += AlertTextSeparator + this.AlertText;

            return result;
        }

        /// <summary>
        /// Performs actions when the tool is created completely, that is its construction process.
        /// </summary>
        public override void OnFinishCreationTool()
        {
            base.OnFinishCreationTool();

            // The flag is set before Init so that later symbol changes may also create the alert.
            this.backgroundActivityIsPossible = true;

            this.Init();
        }

        /// <summary>
        /// Called when [move finished].
        /// </summary>
        public override void OnMoveFinished()
        {
            base.OnMoveFinished();

            // After a drag, the new price is sent to the existing alert. Without an alert id, this
            // does nothing.
            this.UpdateAlertMonitor();
        }

        /// <summary>
        /// Performs actions when the tool is removed from the table.
        /// </summary>
        /// <remarks>This method is always called after the Dispose method</remarks>
        public override void OnRemoved()
        {
            base.OnRemoved();

            // we use the hard parameters as the tool will never be necessary after DeleteId any more
            this.AlertMonitor = null;

            if (string.IsNullOrEmpty(this.AlertMonitorId))
                return;

            // A failed delete is logged instead of thrown, so removing the line always completes.
            // The processing flag is cleared in every case.
            try
            {
                this.IsAlertMonitorProcessingNow = true;

                Application.Instance.Alerts.Delete(this.AlertMonitorId);
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
            finally
            {
                this.IsAlertMonitorProcessingNow = false;
            }
        }

        /// <inheritdoc />
        public override void Dispose()
        {
            base.Dispose();

            // Detached first so no event reaches the tool after disposal.
            this.AlertMonitor = null;

            if (string.IsNullOrEmpty(this.AlertMonitorId))
                return;

            try
            {
                // Editing is skipped when the alert is no longer in the application's list, for
                // example when it was deleted elsewhere.
                if (Application.Instance.Alerts.All(monitor => monitor.UniqueId != this.AlertMonitorId))
                    return;

                // The alert is left in place with the line's final parameters. OnRemoved runs
                // after this and is the one that deletes it.
                var monitorParameters = this.GetAlertMonitorParameters();
                Application.Instance.Alerts.Edit(this.AlertMonitorId, monitorParameters);
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }

        /// <summary>
        /// Processes the change of state (status) of the alert monitor.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="args">The <see cref="AlertMonitorEventArgs" /> instance containing the event data.</param>
        private void AlertMonitor_Updated(object sender, AlertMonitorEventArgs args)
        {
            if (this.AlertMonitor == null)
                return;

            // A pause, start or finish done on the monitor is mirrored into the line's Enabled
            // state.
            this.Enabled = this.AlertMonitor.Status == AlertMonitorStatus.Active;
        }

        /// <inheritdoc />
        protected override void OnSymbolChanged()
        {
            base.OnSymbolChanged();

            // Before creation finishes, a symbol change must not create an alert.
            if (!this.backgroundActivityIsPossible)
                return;

            this.Init();
        }

        /// <summary>
        /// Initializes this instance.
        /// </summary>
        private void Init()
        {
            // At most one alert per line: an existing id means an alert already exists.
            if (!string.IsNullOrEmpty(this.AlertMonitorId))
                return;

            // Only lines in the main window (0) carry an alert.
            if (this.WinNum != 0)
                return;

            // A missing or fictitious symbol cannot be monitored, so no alert is created until a
            // real symbol is set.
            if (this.Symbol == null || this.Symbol.State == BusinessObjectState.Fake)
                return;

            // Errors from creating or starting the alert are not caught here and reach the caller.
            // The finally block only clears the processing flag.
            try
            {
                this.IsAlertMonitorProcessingNow = true;

                this.AlertMonitor = Application.Instance.Alerts.CreatePriceAlert(this.GetAlertMonitorParameters());
                // Setting the id resolves the monitor again from the application's alert list, and
                // that result replaces the one returned by CreatePriceAlert.
                this.AlertMonitorId = this.AlertMonitor.UniqueId;

                this.AlertMonitor.Start();
            }
            finally
            {
                this.IsAlertMonitorProcessingNow = false;
            }
        }

        /// <summary>
        /// Updates the alert monitor with the specified parameter values.
        /// </summary>
        private void UpdateAlertMonitor()
        {
            // Without an id there is nothing to edit. A fictitious symbol cannot produce
            // parameters.
            if (string.IsNullOrEmpty(this.AlertMonitorId) || this.Symbol.State == BusinessObjectState.Fake)
                return;

            try
            {
                this.IsAlertMonitorProcessingNow = true;

                var monitorParameters = this.GetAlertMonitorParameters();
                Application.Instance.Alerts.Edit(this.AlertMonitorId, monitorParameters);
            }
            finally
            {
                this.IsAlertMonitorProcessingNow = false;
            }
        }

        /// <summary>
        /// Gets the alert monitor parameters.
        /// </summary>
        /// <returns>The alert monitor parameters.</returns>
        private PriceAlertMonitorParameters GetAlertMonitorParameters()
        {
            var monitorParameters = new PriceAlertMonitorParameters { Symbol = this.Symbol };

            // Picks the series the alert watches for each history type. An unknown history type
            // throws, so new types need a mapping here.
            monitorParameters.PriceType = this.Symbol.HistoryType switch
            {
                HistoryType.Bar => PriceType.Close,
                HistoryType.Depth => PriceType.ChartPrice,
                HistoryType.Last => PriceType.Close,
                HistoryType.News => PriceType.StartPrice,
                HistoryType.MarketDepth => PriceType.Close,
                HistoryType.Quote => PriceType.MidPoint,
                _ => throw new ArgumentOutOfRangeException(),
            };
            // Maps the line's cross type to the alert condition. This is the reverse of the
            // mapping in Update.
            monitorParameters.Condition = this.CrossType switch
            {
                AlertHorizontalLineCrossType.CrossAbove => ExpressionOperandCondition.CrossAbove,
                AlertHorizontalLineCrossType.CrossBelow => ExpressionOperandCondition.CrossBelow,
                _ => ExpressionOperandCondition.Cross,
            };

            // The alert price is snapped to the symbol's tick size, so the alert can fire at a
            // slightly different price than the drawn line.
            monitorParameters.Price = this.Symbol.RoundPriceToTickSize(this.Price, this.Symbol.TickSize);

            monitorParameters.SendNotification = true;
            // Null text is sent as an empty string.
            monitorParameters.NotificationText = this.AlertText ?? string.Empty;

            monitorParameters.PlaySound = true;
            monitorParameters.SoundPath = Sound.DefaultAlert;

            monitorParameters.UseCustomDescription = false;
            monitorParameters.CustomDescription = null;

            monitorParameters.AfterExecutionAction = this.AfterExecutionAction;

            return monitorParameters;
        }

        /// <summary>
        /// Gets the alert monitor.
        /// </summary>
        private void GetAlertMonitor()
        {
            if (string.IsNullOrEmpty(this.AlertMonitorId))
                return;

            // A monitor that is not a price alert, or an id that is not found, leaves AlertMonitor
            // null.
            this.AlertMonitor = Application.Instance.Alerts.FirstOrDefault(a => a.UniqueId == this.AlertMonitorId) as IPriceAlertMonitor;
        }
    }
}
