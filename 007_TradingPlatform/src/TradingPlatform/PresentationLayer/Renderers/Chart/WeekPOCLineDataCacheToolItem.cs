/*
 * Finds the price level whose value for a chosen volume-analysis field is largest over a time
 * range. That level is stored as POCPrice and POCValue, together with the pen and settings used to
 * draw it as a line. ReloadData starts a profile calculation and subscribes to its progress and
 * update events, and those handlers only set a reset flag. TickAsync clears the flag and rescans
 * the price levels once the task reports Finished. AbortTask detaches, aborts and disposes the
 * task and sets both results to NaN.
 */
using System;
using System.Collections.Generic;
using System.Drawing;

using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using LineOptions = TradingPlatform.BusinessLayer.LineOptions;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public class WeekPOCLineDataCacheToolItem
    {
        private const string SHOW_VOLUME_ANALYSIS_PROFILE = "Show_Volume_Analysis_Profile";
        private const string VOLUME_ANALYSIS_PROFILE_LINE_PROPERTIES = "Volume_Analysis_Profile_Line_Properties";
        private const string VOLUME_ANALYSIS_PROFILE_LINE_LABEL = "Volume_Analysis_Profile_Line_Label";

        private Color color;
        /// <summary>
        /// Writing this public field directly skips UpdatePen, so the Pen keeps its old dashes
        /// until Style, Color or Width is next set.
        /// </summary>
        public LineStyle style;
        private int width;
        /// <summary>
        /// Set by the task's events and by the Field setter, and consumed by TickAsync, so the
        /// price levels are rescanned at most once per tick however many events arrive.
        /// </summary>
        private bool reset;
        private IVolumeAnalysisCalculationTask volumeAnalysisCalculationTask;

        public string ID { get; set; }
        public string Text { get; set; }
        public string Label { get; set; }
        public Pen Pen { get; private set; }

        public bool ShowLine;

        /// <summary>
        /// Only the Field property sets reset; assigning this field directly does not trigger a
        /// rescan.
        /// </summary>
        public VolumeAnalysisField field = VolumeAnalysisField.Volume;

        public bool Hidden { get; set; }

        public WeekPOCLineDataCacheToolItem(string id, string text, string label)
        {
            // The pen must exist before the property setters below run, because each of them calls
            // UpdatePen, which writes into it. The yellow brush is replaced by the theme color a
            // few lines later.
            this.Pen = new Pen(Brushes.Yellow);
            this.ID = id;
            this.Text = text;
            this.Label = label;
            this.Width = 1;
            this.Style = LineStyle.Solid;
            this.Color = Application.Instance.Themes.SelectedTheme.WarningColor;
            this.Hidden = false;
            UpdatePen();
        }

        public double POCPrice { get; private set; }
        public double POCValue { get; private set; }

        public Color Color { get => this.color; set { this.color = value; UpdatePen(); } }
        public LineStyle Style { get => this.style; set { this.style = value; UpdatePen(); } }
        public int Width
        {
            get => this.width;
            set
            {
                try
                {
                    this.width = value;
                    UpdatePen();
                }
                catch { }
            }
        }

        public VolumeAnalysisField Field { get => this.field; set { this.field = value; this.reset = true; } }

        public bool LoadingTaskWasInitiazed => this.volumeAnalysisCalculationTask != null;

        /// <summary>
        /// With no task, both this and LoadingTaskFinished are false; any state other than Finished
        /// counts as in process.
        /// </summary>
        public bool LoadingTaskInProcess => this.volumeAnalysisCalculationTask != null &&
                                            this.volumeAnalysisCalculationTask.Progress.State != VolumeAnalysisCalculationState.Finished;

        public bool LoadingTaskFinished => this.volumeAnalysisCalculationTask != null &&
                                           this.volumeAnalysisCalculationTask.Progress.State == VolumeAnalysisCalculationState.Finished;

        private void UpdatePen()
        {
            try
            {
                this.Pen.Color = this.Color;
                this.Pen.Width = this.Width;
                Utils.ProcessPen(this.Pen, this.style);
            }
            catch { }
        }

        public void AbortTask()
        {
            if (this.volumeAnalysisCalculationTask != null)
            {
                // Handlers are detached before aborting, so late events from the dying task cannot
                // set reset again.
                this.volumeAnalysisCalculationTask.Result.ItemUpdated -= this.VolumeAnalysisCalculationTask_UpdateReceived;
                this.volumeAnalysisCalculationTask.Progress.StateChanged -= this.VolumeAnalysisCalculationTask_ProgressChanged;
                this.volumeAnalysisCalculationTask.Progress?.AbortLoading();
                this.volumeAnalysisCalculationTask.Dispose();
                this.volumeAnalysisCalculationTask = null;
            }
            // The results are cleared even when no task exists.
            this.POCPrice = double.NaN;
            this.POCValue = double.NaN;
        }

        private void VolumeAnalysisCalculationTask_ProgressChanged(object sender, VolumeAnalysisTaskEventArgs e)
        {
            this.reset = true;
        }

        private void VolumeAnalysisCalculationTask_UpdateReceived(object sender, VolumeAnalysisDataEventArgs e)
        {
            this.reset = true;
        }

        private void UpdateRawData()
        {
            if (this.volumeAnalysisCalculationTask != null && this.volumeAnalysisCalculationTask.Progress != null &&
                this.volumeAnalysisCalculationTask.Progress.State == VolumeAnalysisCalculationState.Finished)
            {
                // Starting from double.MinValue with a strict > means that among equal maxima the
                // first level in PriceLevels order wins. For example, levels 100→5, 101→9 and
                // 102→9 give POCPrice 101 and POCValue 9. With no levels, POCPrice keeps its
                // previous value and POCValue becomes double.MinValue.
                double maxValue = double.MinValue;
                foreach (var kv in this.volumeAnalysisCalculationTask.Result.PriceLevels)
                {
                    double value = kv.Value.GetValue(this.Field);
                    if (value > maxValue)
                    {
                        maxValue = value;
                        this.POCPrice = kv.Key;
                    }
                }
                this.POCValue = maxValue;
                this.POCPrice = this.POCPrice;
            }
        }

        public void Dispose()
        {
            this.AbortTask();
        }

        public void ReloadData(Symbol symbol, DateTime from, DateTime to, VolumeAnalysisField field, ISessionsContainer sessionsContainer, bool forceReload)
        {
            // Setting Field marks reset before the time check, so the next tick runs
            // UpdateRawData. That call does nothing until the task is Finished, and it clears the
            // flag until an event sets it again.
            this.Field = field;
            // A range that starts after the current UTC time starts no calculation and leaves any
            // existing task in place.
            if (from > Core.Instance.TimeUtils.DateTimeUtcNow)
                return;

            this.volumeAnalysisCalculationTask = Core.Instance.VolumeAnalysis.CalculateProfile(new VolumeAnalysisCalculationRequest()
            {
                Symbol = symbol,
                From = from,
                To = to,
                DeltaCalculationType = symbol.GetDeltaCalculationTypeForVolumeAnalysis(),
                CalculatePriceLevels = true,
                SessionsContainer = sessionsContainer,
                ForceReload = forceReload,
            });
            this.volumeAnalysisCalculationTask.Result.ItemUpdated += this.VolumeAnalysisCalculationTask_UpdateReceived;
            this.volumeAnalysisCalculationTask.Progress.StateChanged += this.VolumeAnalysisCalculationTask_ProgressChanged;
        }

        public IList<SettingItem> Settings
        {
            get
            {
                List<SettingItem> items = new List<SettingItem>();

                // The line-options item and the label item share this relation, which is keyed on
                // the checkbox item's name.
                SettingItemRelationVisibility showLineVisibility = new(SHOW_VOLUME_ANALYSIS_PROFILE + this.ID, true);

                // Every setting name is suffixed with ID so several items can share one settings
                // list, and the setter looks them up by the same names.
                items.Add(new SettingItemBoolean(SHOW_VOLUME_ANALYSIS_PROFILE + this.ID, this.ShowLine)
                {
                    Text = loc._(SHOW_VOLUME_ANALYSIS_PROFILE),
                    VisibilityMode = this.Hidden ? VisibilityMode.Hidden : VisibilityMode.Visible
                });

                items.Add(new SettingItemLineOptions(VOLUME_ANALYSIS_PROFILE_LINE_PROPERTIES + this.ID,
                    new LineOptions()
                    {
                        Color = this.color,
                        LineStyle = this.style,
                        Width = this.width,
                        WithCheckBox = false
                    }, 30)

                {
                    Text = loc._(VOLUME_ANALYSIS_PROFILE_LINE_PROPERTIES),
                    Relation = showLineVisibility,
                    VisibilityMode = this.Hidden ? VisibilityMode.Hidden : VisibilityMode.Visible
                });

                items.Add(new SettingItemString(VOLUME_ANALYSIS_PROFILE_LINE_LABEL + this.ID, this.Label)
                {
                    Text = loc._(VOLUME_ANALYSIS_PROFILE_LINE_LABEL),
                    Relation = showLineVisibility,
                    VisibilityMode = this.Hidden ? VisibilityMode.Hidden : VisibilityMode.Visible
                });

                return items;
            }
            set
            {
                // A missing item leaves the current value unchanged; each cast expects the value
                // type that the getter writes for that name.
                SettingItem item = value.GetItemByName(SHOW_VOLUME_ANALYSIS_PROFILE + this.ID);
                if (item != null)
                    this.ShowLine = (bool)item.Value;

                SettingItem item2 = value.GetItemByName(VOLUME_ANALYSIS_PROFILE_LINE_PROPERTIES + this.ID);
                if (item2 != null)
                {
                    LineOptions options = (LineOptions)item2.Value;
                    // The values go through the property setters, so the pen is rebuilt with the
                    // loaded color, style and width.
                    this.Color = options.Color;
                    this.Style = options.LineStyle;
                    this.Width = options.Width;
                }

                SettingItem item3 = value.GetItemByName(VOLUME_ANALYSIS_PROFILE_LINE_LABEL + this.ID);
                if (item3 != null)
                    this.Label = (string)item3.Value;
            }
        }

        public void TickAsync()
        {
            // This is the only place price levels are rescanned; the event handlers just request
            // it through reset.
            if (this.reset)
            {
                this.reset = false;
                this.UpdateRawData();
            }
        }
    }
}
