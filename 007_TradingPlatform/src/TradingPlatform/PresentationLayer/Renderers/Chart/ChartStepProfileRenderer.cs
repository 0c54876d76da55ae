/*
 * Draws a row of volume profiles on a chart, one per consecutive time step, and places each
 * profile over the bars of its own interval. Reload builds the step intervals from the chart's
 * loaded history with a ChartIntervalGenerator. A background task then computes the newest step on
 * its own and the older steps by splitting one minute-history calculation across their intervals.
 * The generator is kept so that StartNextStepLoading can compute the following interval ahead of
 * time, and OnHistoryExpanded appends that step once live bars pass the end of the last one. Draw
 * hands each finished step to a shared VolumeProfileRenderer, then extends, clips, labels and adds
 * price pointers to the POC and value-area lines it reports back. The Settings getter and setter
 * expose and restore all of this, and every step-related property that actually changes triggers a
 * Reload.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.BusinessLayer.Utils.IntervalGeneration;
using TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile;
using TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.Utils;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.VolumeAnalysis;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public sealed class ChartStepProfileRenderer : VolumeAnalysisBaseRenderer
    {
        public const string RENDERER_NAME = "Step profile";
        /// <summary>
        /// One renderer instance is shared by every step; Draw fills a fresh
        /// VolumeProfileRendererData for each step and passes it here.
        /// </summary>
        private readonly VolumeProfileRenderer volumeProfileRenderer;
        /// <summary>
        /// Single content settings object shared by all steps. It is also registered inside
        /// profileFootprint, and its Enabled flag doubles as this renderer's Visible state.
        /// </summary>
        public readonly VolumeProfileContentSettings ContentSettings;
        /// <summary>
        /// One footprint reused for every step. Draw overwrites its Rectangle and
        /// AdditionalCellWidth before each profile is drawn, so it holds only the values of the
        /// step drawn last.
        /// </summary>
        private readonly VolumeProfileFootprint profileFootprint;
        /// <summary>
        /// Extension modes and pointer flags are restored by the Settings setter and read in Draw
        /// to decide how far POC and value-area lines are stretched and whether pointers are added.
        /// </summary>
        private ProfileLineExtension pocExtension;
        private ProfileLineExtension valueAreaExtension;
        private bool showPocPointer;
        private bool showValueAreaPointer;
        private VolumeProfileLineLabelInfo pocLabel;
        private readonly VolumeProfileLineLabelInfo vahLabel;
        private readonly VolumeProfileLineLabelInfo valLabel;
        private readonly SetStepProfileVisibilityChartCommand chartCommand;
        /// <summary>
        /// Null means the chart model's own sessions container is used, as resolved by
        /// CurrentSessionContainer.
        /// </summary>
        private CustomSessionsContainer customSessionTemplate;
        private bool useStepsLimit;
        private const int DefaultStepsLimit = 3;
        /// <summary>
        /// Step for the interval following the last one in steps. Its calculation starts ahead of
        /// time in StartNextStepLoading; OnHistoryExpanded moves it into steps; CancelLoading
        /// aborts and clears it.
        /// </summary>
        private StepInfo nextStep;
        /// <summary>
        /// Guards the HistoryExpanded subscription in Reload, so repeated reloads add the handler
        /// to the cash item only once.
        /// </summary>
        private bool historyExpandedSubscribed;
        /// <summary>
        /// Created anew in every Reload and left positioned after the last loaded bar.
        /// StartNextStepLoading advances this same instance, so each call yields the next interval
        /// after the previous one.
        /// </summary>
        private ChartIntervalGenerator intervalGenerator;

        public override bool Visible
        {
            // Visibility is stored in ContentSettings.Enabled, so enabling the content settings
            // and showing the renderer are the same switch.
            get { return ContentSettings.Enabled; }
            set { ContentSettings.Enabled = value; }
        }

        public override bool StoreSettingsManually
        {
            get { return true; }
        }

        public string LocalizedRendererName
        {
            // The localized renderer name gets the chart command's Index appended, so several step
            // profiles on one chart show distinct titles.
            get { return loc._(StringTable.RendererNameKey(), null, StringTable.LocalizationContext()) + StringTable.RendererIndexSeparator() + ChartCommand.Index.ToString(); }
        }

        private string settingsGroupName
        {
            // The settings group name also carries the command Index. The Settings setter looks
            // for this name first and only then falls back to the legacy name.
            get { return StringTable.SettingsGroupPrefix() + ChartCommand.Index.ToString(); }
        }

        public SetStepProfileVisibilityChartCommand ChartCommand
        {
            get { return chartCommand; }
        }

        public CustomSessionsContainer CustomSessionTemplate
        {
            get { return customSessionTemplate; }
            // Reloads only on a real change, and the reload is not forced.
            set
            {
                if (customSessionTemplate == value)
                    return;

                customSessionTemplate = value;
                Reload(false);
            }
        }

        public ISessionsContainer CurrentSessionContainer
        {
            get
            {
                // A custom session template takes priority. Otherwise the chart model's sessions
                // are used, and the result is null when there is no chart or model yet.
                ISessionsContainer container = CustomSessionTemplate;
                if (container == null)
                {
                    Chart currentChart = chart;
                    if (currentChart == null)
                        return null;

                    ChartMvcModel model = currentChart.Model;
                    if (model == null)
                        return null;

                    container = model.SessionsContainer;
                }
                return container;
            }
        }

        public StepProfilePeriod StepValue
        {
            get { return stepValue; }
            // Assigning the same period is ignored. Any other value rebuilds the steps with
            // Reload(false).
            set
            {
                if (StepValue == value)
                    return;

                stepValue = value;
                Reload(false);
            }
        }

        public VolumeAnalysisField DataType
        {
            get { return ContentSettings.Field; }
            set { ContentSettings.Field = value; }
        }

        public int StepCoefficient
        {
            get { return stepCoefficient; }
            // Same pattern as StepValue: an unchanged coefficient does nothing, and a new one
            // reloads without forcing.
            set
            {
                if (stepCoefficient == value)
                    return;

                stepCoefficient = value;
                Reload(false);
            }
        }

        public bool UseStepsLimit
        {
            get { return useStepsLimit; }
            // Changes to the limit flag reload with forceReload true. That flag reaches the
            // calculation requests as ForceReload.
            set
            {
                if (useStepsLimit == value)
                    return;

                useStepsLimit = value;
                Reload(true);
            }
        }

        public int StepsLimit
        {
            get { return stepsLimit; }
            // Like UseStepsLimit, a new limit forces a reload. The constructor's assignment of
            // DefaultStepsLimit is the first such change.
            set
            {
                if (stepsLimit == value)
                    return;

                stepsLimit = value;
                Reload(true);
            }
        }

        /// <summary>
        /// Number of extra steps loaded on top of the limit: 3 divided by the step length in days,
        /// rounded up. If the period's Duration is one hour, this gives 3 / (1/24) = 72. For a
        /// one-day period it gives 3, and for seven days ceil(3/7) = 1.
        /// </summary>
        private int LoadStepsOffset
        {
            get
            {
                Period period = new Period(GetBasePeriod(), StepCoefficient);
                return (int)Math.Ceiling(3d / period.Duration.TotalDays);
            }
        }

        /// <summary>
        /// False when there are no steps. Otherwise true while any step still lacks a task, or has
        /// a Progress that has not reached Finished. CompletedCalculationTask carries no Progress,
        /// so split steps count as done.
        /// </summary>
        public bool IsLoading
        {
            get
            {
                if (steps == null || steps.Count == 0)
                    return false;

                return steps.Any(s => s.VolumeInfoTask == null || (s.VolumeInfoTask.Progress != null && s.VolumeInfoTask.Progress.State != VolumeAnalysisCalculationState.Finished));
            }
        }

        /// <summary>
        /// Defaults: one-hour steps, coefficient 1. stepsLimit starts at 1 and is raised to
        /// DefaultStepsLimit in the constructor.
        /// </summary>
        private StepProfilePeriod stepValue = StepProfilePeriod.Hour;

        private int stepCoefficient = 1;

        private int stepsLimit = 1;

        /// <summary>
        /// Replaced in each Reload by a fresh source whose token goes to that reload's LoadSteps
        /// task. CancelLoading cancels and disposes it, then sets the field to null.
        /// </summary>
        private CancellationTokenSource loadingCancellation = new CancellationTokenSource();

        /// <summary>
        /// Steps in chronological order. Reload assigns a new list, and LoadSteps may reassign it
        /// when the steps limit is on.
        /// </summary>
        private List<StepInfo> steps = new List<StepInfo>();

        public ChartStepProfileRenderer(Chart chart, SetStepProfileVisibilityChartCommand chartCommand)
            : base(chart)
        {
            this.chartCommand = chartCommand;
            volumeProfileRenderer = new VolumeProfileRenderer();
            // Content starts disabled, so the renderer is hidden until settings or the chart
            // command enable it.
            ContentSettings = new VolumeProfileContentSettings(1)
            {
                Enabled = false,
                AllowLabels = false,
                ValueAligment = NativeAlignment.Center,
                WidthOfHistogramPercent = 40,
                AllowCustomColoringManager = false,
                VisualizationMode = VolumeProfileVisualizationMode.Histogram,
                AllowBuySellVolumeField = true
            };
            profileFootprint = new VolumeProfileFootprint();
            // Registering the content settings in the footprint makes every profile drawn through
            // it use these settings.
            profileFootprint.ContentSettings.Add(ContentSettings);
            profileFootprint.GeneralContentSettings.Enabled = false;
            // The POC label color comes from the selected theme's WarningColor, read once here.
            // VAH and VAL use a fixed color.
            pocLabel = new VolumeProfileLineLabelInfo(StringTable.PocLabelText(), TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.WarningColor, new Font(StringTable.LabelFontName(), 10f, FontStyle.Regular));
            vahLabel = new VolumeProfileLineLabelInfo(StringTable.VahLabelText(), Color.FromArgb(0, 86, 108), new Font(StringTable.LabelFontName(), 10f, FontStyle.Regular));
            valLabel = new VolumeProfileLineLabelInfo(StringTable.ValLabelText(), Color.FromArgb(0, 86, 108), new Font(StringTable.LabelFontName(), 10f, FontStyle.Regular));
            // useStepsLimit is already false, so this setter returns at once. StepsLimit then
            // changes from 1 to 3 and calls Reload(true). That subscribes to HistoryExpanded if a
            // main series exists, cancels any loading, and stops because Visible is still false.
            UseStepsLimit = false;
            StepsLimit = DefaultStepsLimit;
        }

        public override IList<SettingItem> Settings
        {
            get
            {
                // The base settings list is extended in place with the step, session, content and
                // line settings, and then wrapped in a single named group.
                IList<SettingItem> settings = base.Settings;
                // All step-related selectors share this separator group, so they appear together.
                SettingItemSeparatorGroup separatorGroup = new SettingItemSeparatorGroup(string.Empty, 10);

                // The base on/off switch is hidden because visibility is driven by OnVisibleChange
                // and the chart command.
                if (settings.GetItemByName(StringTable.BaseSwitcherSettingName()) is SettingItemBooleanSwitcher switcher)
                    switcher.VisibilityMode = VisibilityMode.Hidden;

                // The selected item stores StepValue as an int. The setter casts that int back
                // into StepProfilePeriod.
                List<SelectItem> periodItems = GetStepPeriodItems();
                settings.Add(new SettingItemSelectorLocalized(StringTable.StepPeriodSettingName(), new SelectItem(StringTable.SelectedItemText(), (int)StepValue), periodItems, 0)
                {
                    Text = loc._(StringTable.StepPeriodSettingText(), null, StringTable.LocalizationContext()),
                    ValueChangingBehavior = SettingItemValueChangingBehavior.WithConfirmation,
                    SeparatorGroup = separatorGroup
                });

                // Minimum 1 keeps the coefficient at one or more when it is edited through this
                // item. LoadStepsOffset divides by the resulting period length.
                settings.Add(new SettingItemInteger(StringTable.StepCoefficientSettingName(), StepCoefficient, 0)
                {
                    Text = loc._(StringTable.StepCoefficientSettingText(), null, StringTable.LocalizationContext()),
                    Minimum = 1,
                    Increment = 1,
                    ValueChangingBehavior = SettingItemValueChangingBehavior.WithConfirmation,
                    SeparatorGroup = separatorGroup
                });

                // The enability toggler carries UseStepsLimit. The setter reads limitItem.Enabled
                // back into UseStepsLimit and the value into StepsLimit.
                settings.Add(new SettingItemInteger(StringTable.StepsLimitSettingName(), StepsLimit, 0)
                {
                    Text = loc._(StringTable.StepsLimitSettingText(), null, StringTable.LocalizationContext()),
                    Minimum = 1,
                    UseEnabilityToggler = true,
                    Enabled = UseStepsLimit,
                    ValueChangingBehavior = SettingItemValueChangingBehavior.WithConfirmation,
                    SeparatorGroup = separatorGroup
                });

                // The first entry has a null value and stands for no custom template. The
                // remaining entries are built from the core's custom sessions, using their Id as
                // the value.
                SelectItem defaultSession = new SelectItem(StringTable.DefaultSessionText(), (IComparable)null);
                List<SelectItem> sessionItems = new List<SelectItem> { defaultSession };
                sessionItems.AddRange(Core.Instance.CustomSessions.Select(s => new SelectItem(s.Name, s.Id)));
                string sessionId = CustomSessionTemplate?.Id;
                // Entries are compared to the current template Id by reference. When nothing
                // matches, the first entry (the default) is selected.
                SelectItem selectedSession = sessionItems.FirstOrDefault(i => ReferenceEquals(i.Value, sessionId)) ?? sessionItems.First();
                settings.Add(new SettingItemSelectorLocalized(StringTable.SessionTemplateSettingName(), selectedSession, sessionItems, 0)
                {
                    Text = loc._(StringTable.SessionTemplateSettingText(), null, StringTable.LocalizationContext()),
                    ValueChangingBehavior = SettingItemValueChangingBehavior.WithConfirmation,
                    SeparatorGroup = separatorGroup
                });

                // The content settings are adjusted before they are appended. An entry is removed
                // from the content selector, and two items are hidden, so they do not appear in
                // this renderer's panel.
                IList<SettingItem> contentSettings = ContentSettings.Settings;
                if (contentSettings.GetItemByName(StringTable.ContentSelectorSettingName()) is SettingItemSelectorLocalized contentSelector)
                {
                    SelectItem removedItem = contentSelector.Items.FirstOrDefault(i => i.Value.CompareTo(1) == 0);
                    contentSelector.Items.Remove(removedItem);
                }

                SettingItem hiddenItem = contentSettings.GetItemByName(StringTable.HiddenContentSettingName());
                if (hiddenItem != null)
                    hiddenItem.VisibilityMode = VisibilityMode.Hidden;

                SettingItem secondHiddenItem = contentSettings.GetItemByName(StringTable.SecondHiddenContentSettingName());
                if (secondHiddenItem != null)
                    secondHiddenItem.VisibilityMode = VisibilityMode.Hidden;

                settings.AddRange(contentSettings);

                SettingItemSeparatorGroup pocGroup = null;
                SettingItemRelation pocRelation = null;
                SettingItem anchorItem;
                // The POC extension, pointer and label items borrow the POC item's separator group
                // and relation, so they sit and hide together with it. They stay null when that
                // item is absent.
                if (contentSettings.TryGetItemByName(StringTable.PocSettingName(), out anchorItem))
                {
                    pocGroup = anchorItem.SeparatorGroup;
                    pocRelation = anchorItem.Relation;
                }

                // One list of extension choices is used by both the POC and the value-area
                // selectors.
                List<SelectItem> extensionItems = new List<SelectItem>
                {
                    new SelectItem(ProfileLineExtension.None.GetDescription(), ProfileLineExtension.None),
                    new SelectItem(ProfileLineExtension.ToProfileEnd.GetDescription(), ProfileLineExtension.ToProfileEnd),
                    new SelectItem(ProfileLineExtension.UntilTouched.GetDescription(), ProfileLineExtension.UntilTouched),
                    new SelectItem(ProfileLineExtension.ToRightEdge.GetDescription(), ProfileLineExtension.ToRightEdge)
                };

                settings.Add(new SettingItemSelectorLocalized(StringTable.PocExtensionSettingName(), new SelectItem(pocExtension.GetDescription(), pocExtension), extensionItems, 0)
                {
                    Text = loc._(StringTable.PocExtensionSettingText(), null, StringTable.LocalizationContext()),
                    Relation = pocRelation,
                    SeparatorGroup = pocGroup
                });

                // The pointer is shown only when the POC item's relation holds and the POC
                // extension is one of the three modes other than None.
                SettingItemMultipleRelation pocPointerRelation = new SettingItemMultipleRelation(new SettingItemRelation[]
                {
                    pocRelation,
                    new SettingItemRelationVisibility(StringTable.PocExtensionSettingName(), new object[] { ProfileLineExtension.ToProfileEnd, ProfileLineExtension.UntilTouched, ProfileLineExtension.ToRightEdge })
                });

                settings.Add(new SettingItemBoolean(StringTable.PocPointerSettingName(), showPocPointer, 0)
                {
                    Text = loc._(StringTable.PocPointerSettingText(), null, StringTable.LocalizationContext()),
                    Relation = pocPointerRelation,
                    SeparatorGroup = pocGroup
                });

                // POC label settings follow the same combined relation as the pointer and are
                // moved into the POC separator group.
                IList<SettingItem> pocLabelSettings = pocLabel.GetSettings(100, pocPointerRelation);
                foreach (SettingItem item in pocLabelSettings)
                    item.SeparatorGroup = pocGroup;
                settings.AddRange(pocLabelSettings);

                // The value-area items repeat the POC pattern, anchored on the value-area content
                // item and its relation.
                SettingItemSeparatorGroup valueAreaGroup = null;
                SettingItemRelation valueAreaRelation = null;
                if (contentSettings.TryGetItemByName(StringTable.ValueAreaSettingName(), out anchorItem))
                {
                    valueAreaGroup = anchorItem.SeparatorGroup;
                    valueAreaRelation = anchorItem.Relation;
                }

                settings.Add(new SettingItemSelectorLocalized(StringTable.ValueAreaExtensionSettingName(), new SelectItem(StringTable.SelectedItemText(), valueAreaExtension), extensionItems, 0)
                {
                    Text = loc._(StringTable.ValueAreaExtensionSettingText(), null, StringTable.LocalizationContext()),
                    Relation = valueAreaRelation,
                    SeparatorGroup = valueAreaGroup
                });

                SettingItemMultipleRelation valueAreaPointerRelation = new SettingItemMultipleRelation(new SettingItemRelation[]
                {
                    valueAreaRelation,
                    new SettingItemRelationVisibility(StringTable.ValueAreaExtensionSettingName(), new object[] { ProfileLineExtension.ToProfileEnd, ProfileLineExtension.UntilTouched, ProfileLineExtension.ToRightEdge })
                });

                settings.Add(new SettingItemBoolean(StringTable.ValueAreaPointerSettingName(), showValueAreaPointer, 0)
                {
                    Text = loc._(StringTable.ValueAreaPointerSettingText(), null, StringTable.LocalizationContext()),
                    Relation = valueAreaPointerRelation,
                    SeparatorGroup = valueAreaGroup
                });

                IList<SettingItem> vahLabelSettings = vahLabel.GetSettings(100, valueAreaPointerRelation);
                foreach (SettingItem item in vahLabelSettings)
                    item.SeparatorGroup = valueAreaGroup;

                // VAH and VAL label settings are built separately, with different first arguments,
                // and both land in the value-area group.
                IList<SettingItem> valLabelSettings = valLabel.GetSettings(200, valueAreaPointerRelation);
                foreach (SettingItem item in valLabelSettings)
                    item.SeparatorGroup = valueAreaGroup;

                settings.AddRange(vahLabelSettings);
                settings.AddRange(valLabelSettings);

                // Everything is returned as one group, named by settingsGroupName and titled with
                // the localized renderer name.
                SettingItemGroup group = new SettingItemGroup(settingsGroupName, settings, 0)
                {
                    Text = LocalizedRendererName
                };
                return new List<SettingItem> { group };
            }
            set
            {
                // The setter accepts the current group name first and then the legacy name
                // (renderer key, legacy separator, command Index). Without either group nothing is
                // applied.
                SettingItemGroup group = null;
                SettingItem item;
                if (value.TryGetItemByName(settingsGroupName, out item) && item is SettingItemGroup currentGroup)
                    group = currentGroup;
                else if (value.TryGetItemByName(StringTable.RendererNameKey() + StringTable.LegacyGroupSeparator() + ChartCommand.Index, out item) && item is SettingItemGroup legacyGroup)
                    group = legacyGroup;

                if (group == null)
                    return;

                // Restoring is skipped entirely when the chart's volume-analysis set disallows
                // step profiles.
                if (chart != null && chart.VolumeAnalysisRenderersSet != null && !chart.VolumeAnalysisRenderersSet.AllowStepProfile)
                    return;

                IList<SettingItem> groupSettings = (IList<SettingItem>)group.Value;
                // Base settings are applied before the renderer-specific items are read.
                base.Settings = value;

                SettingItem visibilityItem = groupSettings.GetItemByName(StringTable.VisibilitySettingName());
                // Visibility goes through OnVisibleChange, which executes a clone of the chart
                // command, instead of setting ContentSettings.Enabled directly.
                if (visibilityItem != null)
                    OnVisibleChange((bool)visibilityItem.Value);

                // The session, period, coefficient and limit assignments go through property
                // setters. Each value that differs starts its own Reload, so restoring several
                // changed values reloads several times in a row.
                if (groupSettings.GetItemByName(StringTable.SessionTemplateSettingName())?.Value is SelectItem sessionItem)
                    CustomSessionTemplate = Core.Instance.CustomSessions[sessionItem.Value?.ToString()] as CustomSessionsContainer;

                if (groupSettings.GetItemByName(StringTable.StepPeriodSettingName()) is SettingItemSelectorLocalized periodSelector)
                    StepValue = (StepProfilePeriod)(int)((SelectItem)periodSelector.Value).Value;

                if (groupSettings.GetItemByName(StringTable.StepCoefficientSettingName()) is SettingItemInteger coefficientItem)
                    StepCoefficient = (int)coefficientItem.Value;

                // StepsLimit is assigned before UseStepsLimit. Both setters force a reload when
                // their value changes.
                if (groupSettings.GetItemByName(StringTable.StepsLimitSettingName()) is SettingItemInteger limitItem)
                {
                    StepsLimit = (int)limitItem.Value;
                    UseStepsLimit = limitItem.Enabled;
                }

                if (groupSettings.GetItemByName(StringTable.PocExtensionSettingName()) is SettingItemSelectorLocalized pocSelector && pocSelector.Value is SelectItem pocItem)
                    pocExtension = (ProfileLineExtension)pocItem.Value;

                if (groupSettings.GetItemByName(StringTable.PocPointerSettingName()) is SettingItemBoolean pocPointerItem)
                    showPocPointer = (bool)pocPointerItem.Value;

                // Labels read their own items from the group settings list, and ContentSettings
                // takes the same list last.
                pocLabel.ApplySettings(groupSettings);

                if (groupSettings.GetItemByName(StringTable.ValueAreaExtensionSettingName()) is SettingItemSelectorLocalized valueAreaSelector && valueAreaSelector.Value is SelectItem valueAreaItem)
                    valueAreaExtension = (ProfileLineExtension)valueAreaItem.Value;

                if (groupSettings.GetItemByName(StringTable.ValueAreaPointerSettingName()) is SettingItemBoolean valueAreaPointerItem)
                    showValueAreaPointer = (bool)valueAreaPointerItem.Value;

                vahLabel.ApplySettings(groupSettings);
                valLabel.ApplySettings(groupSettings);
                ContentSettings.Settings = groupSettings;
            }
        }

        /// <summary>
        /// Rebuilds the step list from the chart's current history and starts loading it.
        /// forceReload is passed through to the calculation requests. Exceptions are logged, not
        /// rethrown.
        /// </summary>
        public void Reload(bool forceReload)
        {
            try
            {
                // Nothing is loaded when the chart's volume-analysis set disallows step profiles.
                if (chart != null && chart.VolumeAnalysisRenderersSet != null && !chart.VolumeAnalysisRenderersSet.AllowStepProfile)
                    return;

                // The history subscription is made once, on the first reload that finds a main
                // series. It happens even when the renderer is hidden, so later history growth can
                // append steps.
                if (!historyExpandedSubscribed && chart.MainCashItemSeries != null)
                {
                    chart.MainCashItemSeries.CashItem.HistoryExpanded += OnHistoryExpanded;
                    historyExpandedSubscribed = true;
                }

                // Any earlier load is cancelled and all existing step tasks are aborted before new
                // steps are built. This runs even when the checks below end the reload early.
                CancelLoading();

                // Without visibility, a symbol, or at least one loaded bar, steps stay empty after
                // the cancel above.
                if (!Visible || chart.Model.Symbol == null || chart.MainCashItemSeries == null || chart.MainCashItemSeries.CashItem == null || chart.MainCashItemSeries.CashItem.historicalData == null || chart.MainCashItemSeries.CashItem.historicalData.Count == 0)
                    return;

                List<StepInfo> newSteps = new List<StepInfo>();
                // Index 0 from the Begin origin is taken as the earliest loaded bar. Its TimeLeft
                // anchors the interval generator.
                DateTime historyStart = chart.MainCashItemSeries.CashItem.historicalData[0, SeekOriginHistory.Begin].TimeLeft;
                Period period = new Period(GetBasePeriod(), StepCoefficient);
                // The generator uses the current session container, the chart's time zone and its
                // session-boundary reset flag, so step boundaries follow the same sessions as the
                // chart.
                intervalGenerator = new ChartIntervalGenerator(historyStart, period, CurrentSessionContainer, chart.Model.CurrentTimeZone, chart.Model.IsResetOnSessionBoundaryEnabled);
                // Advances the generator up to the right edge of the bar at index 0 from the End
                // origin, i.e. the latest loaded bar. Intervals then covers everything up to the
                // present, and later MoveNext calls yield future steps.
                intervalGenerator.MoveUntil(new DateTime(chart.MainCashItemSeries.CashItem.historicalData[0, SeekOriginHistory.End].TicksRight, DateTimeKind.Utc));
                // Example: StepsLimit 3, one-hour steps, chart aggregation different from the step
                // period, offset 72: 3 + 72 = 75. With equal periods it would be 4 + 72 = 76.
                int stepsToLoad = (period == chart.Model.Aggregation.GetPeriod ? StepsLimit + 1 : StepsLimit) + LoadStepsOffset;

                IEnumerable<Interval<DateTime>> intervals;
                // With the limit on, only the newest stepsToLoad intervals are considered.
                // LoadSteps later trims them to those that have price levels.
                if (UseStepsLimit)
                    intervals = intervalGenerator.Intervals.TakeLast(stepsToLoad);
                else
                    intervals = intervalGenerator.Intervals;

                foreach (Interval<DateTime> interval in intervals)
                {
                    // Intervals starting before the first loaded bar are dropped. For example,
                    // with history starting at 10:17, the 10:00–11:00 hourly step is skipped.
                    if (!(interval.From < historyStart))
                        newSteps.Add(new StepInfo { Interval = interval });
                }

                // The new list is published before loading starts, so Draw and IsLoading see steps
                // without tasks as still loading.
                steps = newSteps;
                // The new token source is stored so the next Reload or CancelLoading can stop this
                // load. The same token also cancels the task before it starts.
                CancellationTokenSource cancellation = new CancellationTokenSource();
                CancellationToken token = cancellation.Token;
                loadingCancellation = cancellation;
                Task.Factory.StartNew(() => LoadSteps(newSteps, forceReload, token, stepsToLoad), token);

                // The step after the newest one starts calculating right away.
                // StartNextStepLoading needs the generator built above.
                if (newSteps.Count > 0)
                    StartNextStepLoading();
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex, null, LoggingLevel.Error, null);
            }
        }

        /// <summary>
        /// Loads step data in the background. The newest step gets its own calculation task. All
        /// older steps share one minute-history calculation whose bars are then summed per step. On
        /// cancellation, the progress in flight is aborted and disposed.
        /// </summary>
        private void LoadSteps(List<StepInfo> loadingSteps, bool forceReload, CancellationToken token, int stepsToLoad)
        {
            if (loadingSteps.Count > 0)
            {
                StepInfo lastStep = loadingSteps.Last();
                // The newest step is calculated through a time-range request. Its task stays on
                // the step, so IsLoading and CancelLoading can track it.
                lastStep.VolumeInfoTask = Core.Instance.VolumeAnalysis.CalculateProfile(CreateRequest(lastStep.Interval.From, lastStep.Interval.To, forceReload));
                // Blocks until that calculation finishes or the token is cancelled.
                lastStep.VolumeInfoTask.Progress.Wait(token);
                if (token.IsCancellationRequested)
                {
                    lastStep.VolumeInfoTask.Progress.AbortLoading();
                    ((IDisposable)lastStep.VolumeInfoTask.Progress).Dispose();
                    return;
                }
            }

            // With a single step, the shared calculation below is not needed.
            if (loadingSteps.Count <= 1)
                return;

            Period minutePeriod = Period.MIN1;
            Symbol symbol = chart.Model.Symbol;
            // Minute bars run from the first step's start to the last step's start. That covers
            // every step except the newest, which was calculated above.
            HistoryRequestParameters historyParameters = new HistoryRequestParameters
            {
                Symbol = chart.Model.Symbol,
                CancellationToken = token,
                FromTime = loadingSteps.First().Interval.From,
                ToTime = loadingSteps.Last().Interval.From,
                Aggregation = new HistoryAggregationTime(minutePeriod, chart.Model.Symbol.HistoryType),
                SessionsContainer = CurrentSessionContainer
            };
            HistoricalData history = symbol.GetHistory(historyParameters);
            // Volume analysis is computed over the whole minute history. Each bar then carries its
            // own VolumeAnalysisData for the split below.
            IVolumeAnalysisCalculationProgress progress = Core.Instance.VolumeAnalysis.CalculateProfile(history, CreateParameters(forceReload));
            progress.Wait(token);
            if (token.IsCancellationRequested)
            {
                progress.AbortLoading();
                ((IDisposable)progress).Dispose();
                return;
            }

            // Reading from the End origin, index 0 is treated as the newest minute bar, so the
            // scan runs backward in time. Steps are visited from the second newest down to the
            // oldest, and historyIndex only moves forward.
            if (history.Count > 0)
            {
                int historyIndex = 0;
                for (int i = loadingSteps.Count - 2; i >= 0; i--)
                {
                    StepInfo step = loadingSteps[i];
                    VolumeAnalysisData stepData = new VolumeAnalysisData();

                    // Bars at or after this step's end are skipped. Example: for steps 10–11,
                    // 11–12 and 12–13, step 11–12 skips minute bars from 12:00 on, then sums 11:59
                    // down to 11:00.
                    while (historyIndex < history.Count && history[historyIndex, SeekOriginHistory.End].TimeLeft >= step.Interval.To)
                        historyIndex++;

                    while (historyIndex < history.Count)
                    {
                        IHistoryItem item = history[historyIndex, SeekOriginHistory.End];
                        // The first bar older than this step's start ends the step. That bar stays
                        // at historyIndex for the next, older step: 10:59 begins step 10–11.
                        if (item.TimeLeft < step.Interval.From)
                            break;

                        if (item.VolumeAnalysisData != null)
                            stepData.Combine(item.VolumeAnalysisData);
                        historyIndex++;
                    }

                    // The summed data is wrapped in a completed task with no Progress. IsLoading
                    // treats it as finished, and CancelLoading only disposes it.
                    step.VolumeInfoTask = new CompletedCalculationTask { Result = stepData };
                }
            }

            // Steps without price levels are removed, then only the newest stepsToLoad minus
            // LoadStepsOffset are kept. That is StepsLimit, or StepsLimit + 1 when the step period
            // equals the chart aggregation. For example, 75 − 72 = 3.
            if (UseStepsLimit)
                steps = loadingSteps.Where(HasPriceLevels).TakeLast(stepsToLoad - LoadStepsOffset).ToList();

            // The shared progress and the minute history are released only after every step has
            // copied its combined data.
            progress.AbortLoading();
            ((IDisposable)progress).Dispose();
            history.Dispose();
        }

        /// <summary>
        /// Filter for the limited step list. A step without a task is dropped. A task with no
        /// result yet is kept. A result whose PriceLevels is null also passes, because null
        /// compared with 0 is not equal. Only an empty PriceLevels dictionary is rejected.
        /// </summary>
        private static bool HasPriceLevels(StepInfo step)
        {
            if (step.VolumeInfoTask == null)
                return false;

            VolumeAnalysisData result = step.VolumeInfoTask.Result;
            if (result == null)
                return true;

            return result.PriceLevels?.Count != 0;
        }

        /// <summary>
        /// Cancels the current load token, aborts and disposes each step's calculation, clears the
        /// step list, and does the same for the step computed ahead. Errors while aborting are
        /// logged.
        /// </summary>
        public void CancelLoading()
        {
            // The token source is nulled after disposal, so a second call skips this block.
            if (loadingCancellation != null)
            {
                loadingCancellation.Cancel();
                loadingCancellation.Dispose();
                loadingCancellation = null;
            }

            try
            {
                // Steps whose task has a Progress get their loading aborted before disposal.
                // CompletedCalculationTask has no Progress and is only disposed.
                for (int i = 0; i < steps.Count; i++)
                {
                    if (steps[i].VolumeInfoTask != null)
                    {
                        if (steps[i].VolumeInfoTask.Progress != null)
                        {
                            steps[i].VolumeInfoTask.Progress.AbortLoading();
                            ((IDisposable)steps[i].VolumeInfoTask).Dispose();
                        }
                        ((IDisposable)steps[i].VolumeInfoTask).Dispose();
                    }
                }
                // Clearing the list also empties the list that a LoadSteps task still running may
                // hold, because Reload passes it the same instance.
                steps.Clear();

                // The step computed ahead is aborted the same way, and the field is reset, so
                // OnHistoryExpanded has nothing to append until the next Reload starts a new one.
                if (nextStep != null && nextStep.VolumeInfoTask != null)
                {
                    if (nextStep.VolumeInfoTask.Progress != null)
                    {
                        nextStep.VolumeInfoTask.Progress.AbortLoading();
                        ((IDisposable)nextStep.VolumeInfoTask).Dispose();
                    }
                    ((IDisposable)nextStep.VolumeInfoTask).Dispose();
                }
                nextStep = null;
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex, null, LoggingLevel.Error, null);
            }
        }

        /// <summary>
        /// Handler for the cash item's history growth. It appends the step computed ahead once live
        /// data passes the end of the newest step.
        /// </summary>
        private void OnHistoryExpanded(CashItem cashItem, int startIdx, int endIdx)
        {
            if (steps.Count == 0)
                return;

            if (chart.MainCashItemSeries?.CashItem == null)
                return;

            if (chart.VolumeAnalysisRenderersSet != null && !chart.VolumeAnalysisRenderersSet.AllowStepProfile)
                return;

            if (!Visible)
                return;

            try
            {
                // The list is read once, so the newest step is taken from the list that existed
                // when the handler started.
                List<StepInfo> currentSteps = steps;
                StepInfo lastStep = currentSteps[currentSteps.Count - 1];
                // Nothing happens until the right edge of the latest bar reaches the newest step's
                // end. For an 11:00–12:00 step this means a bar ending at or after 12:00.
                if (chart.MainCashItemSeries.CashItem.historicalData[0, SeekOriginHistory.End].TicksRight < lastStep.Interval.To.Ticks)
                    return;

                // The step computed ahead joins the list, and the interval after it starts
                // calculating. Each crossing therefore adds exactly one step.
                if (nextStep != null)
                {
                    steps.Add(nextStep);
                    StartNextStepLoading();
                }
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex, null, LoggingLevel.Error, null);
            }
        }

        private void StartNextStepLoading()
        {
            // Moves the shared generator one interval further, so repeated calls walk forward
            // through future steps.
            intervalGenerator.MoveNext(); Interval<DateTime> interval = intervalGenerator.Current;
            nextStep = new StepInfo { Interval = interval };
            // The calculation runs on the thread pool. CalculateNextStep stores the task on
            // nextStep when the request is created.
            Task.Factory.StartNew<IVolumeAnalysisCalculationTask>(CalculateNextStep);
        }

        /// <summary>
        /// For each step with a result: computes screen bounds, draws its profile, and collects the
        /// POC and value-area lines the renderer reports. It then extends lines by the chosen mode,
        /// draws them with labels, and queues price pointers. A failing step is logged and skipped;
        /// drawing continues with the next one.
        /// </summary>
        public override void Draw(Graphics gr, ChartWindow window, ChartWindowsContainerBase windowsContainer, object advParams = null)
        {
            if (!Visible || chart.MainCashItemSeries == null)
                return;

            // Pointers are added to the drawing parameters, so nothing is drawn when they are not
            // of the expected type.
            if (!(advParams is ChartRendererDrawingAdvancedParams drawingParams))
                return;

            try
            {
                Rectangle clientRectangle = window.ClientRectangle;
                // Drawing is clipped to the window's client area. The finally block resets the
                // clip even after an exception.
                gr.SetClip(clientRectangle);

                ChartCashItemSeriesCacheScreenDataStorage screenData = chart.MainCashItemSeries.ChartScreenData;
                if (screenData == null || screenData.Count == 0)
                    return;

                // Lines from every step drawn so far build up here. Later steps can close or
                // extend lines that earlier profiles started.
                List<ProfileIntersectionInfo> intersections = new List<ProfileIntersectionInfo>();

                foreach (StepInfo step in steps)
                {
                    try
                    {
                        // Steps that are still loading or were cancelled are skipped.
                        if (step.VolumeInfoTask?.Result == null)
                            continue;

                        bool noLineExtension = pocExtension == ProfileLineExtension.None && valueAreaExtension == ProfileLineExtension.None;

                        // Profiles lying wholly after the last cached screen entry or before the
                        // first are skipped. When any line extension is on, they are still
                        // processed so their lines can reach into view.
                        if (step.Interval.From.Ticks > screenData[screenData.Count - 1].Time && noLineExtension)
                            continue;

                        if (step.Interval.To.Ticks < screenData[0].Time && noLineExtension)
                            continue;

                        PointConverterSettings converterSettings = new PointConverterSettings(true);
                        // If the bar under the step's left edge starts before the step, the
                        // profile starts at that bar's right edge instead. For example, a bar
                        // starting at 09:30 under a 10:00 step moves the left edge to where that
                        // bar ends.
                        int profileLeft = (int)window.PointsConverter.GetScreenX(step.Interval.From.Ticks, converterSettings);
                        int barIndex = (int)window.PointsConverter.GetBarIndexByScreenX(profileLeft);
                        long barLeftTime = 0L;
                        long barRightTime = 0L;
                        chart.MainCashItemSeries.GetTime(barIndex, ref barLeftTime, ref barRightTime);
                        if (barLeftTime != 0L && barRightTime != 0L)
                        {
                            if (barLeftTime < step.Interval.From.Ticks)
                                profileLeft = (int)window.PointsConverter.GetScreenX(barRightTime, null);
                        }

                        // lastBarTime is the left time of the latest bar, or long.MaxValue when
                        // there is no history. The max value keeps the first two branches below
                        // from ever matching.
                        long profileEndTime = step.Interval.To.Ticks;
                        long lastBarTime = long.MaxValue;
                        if (chart.MainCashItemSeries.CashItem != null && chart.MainCashItemSeries.CashItem.historicalData != null && chart.MainCashItemSeries.CashItem.historicalData.Count > 0)
                            lastBarTime = chart.MainCashItemSeries.CashItem.historicalData[0, SeekOriginHistory.End].TicksLeft;

                        int profileRight;
                        // A step starting at or after the latest bar (the live step) extends one
                        // bar width past that bar. A step ending at or after it stops at the bar's
                        // left edge. Any other step ends at its own end time.
                        if (step.Interval.From.Ticks >= lastBarTime)
                            profileRight = (int)window.PointsConverter.GetScreenX(lastBarTime, converterSettings) + chart.BarsWidth;
                        else if (profileEndTime >= lastBarTime)
                            profileRight = (int)window.PointsConverter.GetScreenX(lastBarTime, converterSettings);
                        else
                            profileRight = (int)window.PointsConverter.GetScreenX(profileEndTime, converterSettings);

                        // Profiles entirely left or right of the window are skipped, but only when
                        // no line extension is active.
                        if (profileRight < 0 && noLineExtension)
                            continue;

                        if (profileLeft > clientRectangle.Right && noLineExtension)
                            continue;

                        int profileWidth = profileRight - profileLeft;
                        Rectangle profileRectangle = new Rectangle(
                            ContentSettings.Position == HistogramPosition.Left ? profileRight - profileWidth : profileLeft,
                            0,
                            profileWidth,
                            window.ClientRectangle.Bottom);

                        // A new intersection record is handed to the renderer and filled with this
                        // profile's lines during DrawVolumeProfile.
                        ProfileIntersectionInfo intersection = new ProfileIntersectionInfo();
                        intersections.Add(intersection);

                        // The footprint's rectangle and cell width are overwritten for this step
                        // just before drawing.
                        VolumeProfileParameters parameters = new VolumeProfileParameters(step.VolumeInfoTask.Result, step.Interval.From.Ticks);
                        profileFootprint.Rectangle = profileRectangle;
                        profileFootprint.AdditionalCellWidth = chart.BarsWidth;
                        parameters.ProfileFootprints.Add(profileFootprint);

                        // The custom step comes from the chart's volume-analysis general settings
                        // and the tick size from the chart model. Lines may extend beyond the
                        // visible zone.
                        VolumeProfileRendererData rendererData = new VolumeProfileRendererData(new[] { parameters }, chart.Instrument, window.ClientRectangle, window.PointsConverter)
                        {
                            CustomStep = chart.VolumeAnalysisRenderersSet.GeneralSettings.CustomStep,
                            CustomSymbolTickSize = chart.Model.CurrentSymbolTickSize,
                            FormattedValueProvider = chart.FormattedValueProvider,
                            XScale = (int)window.XScale,
                            Chart = chart,
                            ProfileIntersectionInfo = intersection,
                            ConsiderExtendingLinesBeyondVisibleZone = true
                        };
                        volumeProfileRenderer.DrawVolumeProfile(rendererData, gr);

                        // With both extensions set to None, the line handling below is skipped for
                        // this step.
                        if (pocExtension == ProfileLineExtension.None && valueAreaExtension == ProfileLineExtension.None)
                            continue;

                        if (step.VolumeInfoTask.Result == null)
                            continue;

                        int fromBar = (int)window.PointsConverter.GetBarIndex(step.Interval.From.Ticks);
                        int toBar = (int)window.PointsConverter.GetBarIndex(step.Interval.To.Ticks);
                        HistoricalData history = chart.MainCashItemSeries.CashItem.historicalData;

                        double minPrice;
                        double maxPrice;
                        // The price range comes from the step's price levels. When there are none,
                        // it comes from the highs and lows of the chart bars in the step.
                        // GetPriceRange leaves 0 and double.MaxValue if that bar range is empty.
                        if (step.VolumeInfoTask.Result.PriceLevels.Count > 0)
                        {
                            minPrice = step.VolumeInfoTask.Result.PriceLevels.Keys.Min();
                            maxPrice = step.VolumeInfoTask.Result.PriceLevels.Keys.Max();
                        }
                        else
                        {
                            GetPriceRange(fromBar, toBar, history, out maxPrice, out minPrice);
                        }

                        // UntilTouched: every started line within this step's price range, from
                        // any profile so far, is checked against bars from the step's end bar
                        // onward. Each line ends at the first bar whose low–high range contains
                        // its price.
                        if (pocExtension == ProfileLineExtension.UntilTouched || valueAreaExtension == ProfileLineExtension.UntilTouched)
                        {
                            int startBar = (int)window.PointsConverter.GetBarIndex(step.Interval.To.Ticks);
                            int endBar = window.i1;
                            double rangeMin = minPrice;
                            double rangeMax = maxPrice;
                            IEnumerable<IntersectionInfo> touchLines = intersections
                                .SelectMany(p => p.Lines)
                                .Where(line => ShouldExtendUntilTouched(line) && line.Price >= rangeMin && line.Price <= rangeMax);

                            // The scanned bar range is clamped to the loaded history and skipped
                            // when it is empty or starts before index 0.
                            if (endBar >= history.Count)
                                endBar = history.Count - 1;

                            if (startBar >= 0 && endBar >= startBar)
                            {
                                bool hasOpenLines = false;
                                for (int i = startBar; i <= endBar; i++)
                                {
                                    IHistoryItem bar = history[i, SeekOriginHistory.Begin];
                                    double low = bar[PriceType.Low];
                                    double high = bar[PriceType.High];
                                    foreach (IntersectionInfo line in touchLines)
                                    {
                                        if (line.State != POCIntersectionState.Started)
                                            continue;

                                        // The touched line is rebuilt from its current right end
                                        // to the touching bar's left screen X and closed, so later
                                        // bars and later steps leave it unchanged.
                                        if (line.Price >= low && line.Price <= high)
                                        {
                                            line.Rectangle = new RectangleF(line.Rectangle.Right, line.Rectangle.Y, (int)window.PointsConverter.GetScreenX(bar.TicksLeft, converterSettings) - line.Rectangle.Right, line.Rectangle.Height);
                                            line.State = POCIntersectionState.Closed;
                                        }
                                        else
                                        {
                                            hasOpenLines = true;
                                        }
                                    }

                                    // hasOpenLines is set whenever any started line misses a bar
                                    // and is never cleared inside the loop. The scan stops early
                                    // only when no line stayed open from the first bar on.
                                    if (!hasOpenLines)
                                        break;
                                }
                            }
                        }

                        // ToProfileEnd: started lines of the matching type are stretched to this
                        // profile's rectangle edge and closed. ShouldExtendToProfileEnd marks them
                        // OutOfView instead when the profile lies left of the window.
                        if (pocExtension == ProfileLineExtension.ToProfileEnd || valueAreaExtension == ProfileLineExtension.ToProfileEnd)
                        {
                            int currentProfileRight = profileRight;
                            foreach (IntersectionInfo line in intersections.SelectMany(p => p.Lines).Where(line => ShouldExtendToProfileEnd(line, currentProfileRight)))
                            {
                                if (line.State != POCIntersectionState.Started)
                                    continue;

                                // With histogram position Left, the line runs from its right end
                                // to the profile rectangle's right edge. Otherwise the rectangle
                                // is rebuilt from the profile's left edge, with width up to the
                                // line's former left edge.
                                if (ContentSettings.Position == HistogramPosition.Left)
                                    line.Rectangle = new RectangleF(line.Rectangle.Right, line.Rectangle.Y, profileRectangle.Right - line.Rectangle.Right, line.Rectangle.Height);
                                else
                                    line.Rectangle = new RectangleF(profileRectangle.Left, line.Rectangle.Y, line.Rectangle.Left - profileRectangle.Left, line.Rectangle.Height);

                                line.State = POCIntersectionState.Closed;
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        Core.Instance.Loggers.Log(ex, null, LoggingLevel.Error, null);
                    }
                }

                // Final pass over all collected lines. Lines whose type has extension None are
                // disposed without drawing. OutOfView lines are skipped. Started lines in any mode
                // except ToProfileEnd run to the window's right edge.
                if (intersections.Count > 0)
                {
                    foreach (IntersectionInfo line in intersections.SelectMany(p => p.Lines))
                    {
                        bool isPoc = line.Type == IntersectionLineTypeState.POC;
                        bool isValueArea = IsValueAreaLine(line);

                        if (isPoc && pocExtension == ProfileLineExtension.None || isValueArea && valueAreaExtension == ProfileLineExtension.None)
                        {
                            line.Dispose();
                            continue;
                        }

                        switch (line.State)
                        {
                            case POCIntersectionState.OutOfView:
                                continue;
                            case POCIntersectionState.Started:
                                // && binds tighter than ||, so this reads: a POC line not in
                                // ToProfileEnd mode, or a value-area line not in ToProfileEnd
                                // mode.
                                if (isPoc && pocExtension != ProfileLineExtension.ToProfileEnd || isValueArea && valueAreaExtension != ProfileLineExtension.ToProfileEnd)
                                    line.Rectangle = new RectangleF(line.Rectangle.Right, line.Rectangle.Y, window.ClientRectangle.Right - line.Rectangle.Right, line.Rectangle.Height);
                                break;
                        }

                        DrawLine(line, clientRectangle, gr);

                        // Pointers go only to lines still open, so a line closed by a touch or at
                        // a profile edge gets none.
                        if (showPocPointer && isPoc || showValueAreaPointer && isValueArea)
                        {
                            if (line.State == POCIntersectionState.Started)
                            {
                                // The pointer takes the line's brush, or its pen's brush when the
                                // line has no brush. It is added only when its value lies strictly
                                // between the window's minimum and maximum Y values.
                                DrawPricePointer pointer = CreatePricePointer(line.Price, chart.mainPriceRenderer.cashSettings.DataType, (SolidBrush)(line.Brush ?? line.Pen.Brush));
                                if (pointer.priceValue > window.FminFloatY && pointer.priceValue < window.FmaxFloatY)
                                    drawingParams.DrawPointers.Add(pointer);
                            }
                        }

                        line.Dispose();
                    }

                    intersections.Clear();
                }
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex, null, LoggingLevel.Error, null);
            }
            finally
            {
                gr.ResetClip();
            }
        }

        private static bool IsValueAreaLine(IntersectionInfo line)
        {
            return line.Type == IntersectionLineTypeState.VAH || line.Type == IntersectionLineTypeState.VAL;
        }

        /// <summary>
        /// True for lines whose type uses ToProfileEnd. As a side effect, it marks such lines
        /// OutOfView when the current profile's right edge is left of the screen, which keeps them
        /// out of the final drawing pass.
        /// </summary>
        private bool ShouldExtendToProfileEnd(IntersectionInfo line, int profileRight)
        {
            bool isPocLine = pocExtension == ProfileLineExtension.ToProfileEnd && line.Type == IntersectionLineTypeState.POC;
            bool isValueAreaLine = valueAreaExtension == ProfileLineExtension.ToProfileEnd && IsValueAreaLine(line);
            if (!isPocLine && !isValueAreaLine)
                return false;

            if (profileRight < 0)
            {
                line.State = POCIntersectionState.OutOfView;
                return false;
            }

            return true;
        }

        /// <summary>
        /// Selects lines whose type is set to UntilTouched. POC and value-area lines follow their
        /// separate extension settings.
        /// </summary>
        private bool ShouldExtendUntilTouched(IntersectionInfo line)
        {
            bool isPocLine = pocExtension == ProfileLineExtension.UntilTouched && line.Type == IntersectionLineTypeState.POC;
            bool isValueAreaLine = valueAreaExtension == ProfileLineExtension.UntilTouched && IsValueAreaLine(line);
            return isPocLine || isValueAreaLine;
        }

        /// <summary>
        /// Content settings refresh their theme-dependent values after the base renderer.
        /// </summary>
        public override void ThemeChanged(bool applyToTable)
        {
            base.ThemeChanged(applyToTable);
            ContentSettings?.OnThemeChanged();
        }

        internal override void OnVisibleChange(bool visible)
        {
            // Visibility is applied by executing a clone of the chart command carrying the new
            // flag, not by setting Visible directly.
            ChartCommand.Visibility = visible;
            chart.CommandProcessor.ExecuteCommand(ChartCommand.Clone() as IChartCommand);
        }

        /// <summary>
        /// Returns the highest high and the lowest low of bars startIdx..endIdx, indexed from the
        /// Begin origin, with endIdx clamped to the last bar. For an empty or negative range the
        /// outputs stay 0 and double.MaxValue.
        /// </summary>
        private void GetPriceRange(int startIdx, int endIdx, HistoricalData data, out double maxPrice, out double minPrice)
        {
            maxPrice = 0d;
            minPrice = double.MaxValue;

            if (endIdx >= data.Count)
                endIdx = data.Count - 1;

            // Example: startIdx 5 and endIdx 3 (after clamping) returns immediately, so maxPrice 0
            // and minPrice double.MaxValue reach the caller.
            if (startIdx < 0 || endIdx < startIdx)
                return;

            for (int i = startIdx; i <= endIdx; i++)
            {
                IHistoryItem item = data[i, SeekOriginHistory.Begin];
                double low = item[PriceType.Low];
                double high = item[PriceType.High];
                maxPrice = Math.Max(maxPrice, high);
                minPrice = Math.Min(minPrice, low);
            }
        }

        /// <summary>
        /// Loading is cancelled first, so step tasks are aborted before the settings and labels
        /// they relate to are disposed.
        /// </summary>
        public override void Dispose()
        {
            CancelLoading();
            ContentSettings.Dispose();
            pocLabel.Dispose();
            vahLabel.Dispose();
            valLabel.Dispose();
            base.Dispose();
        }

        /// <summary>
        /// Clips a line to the panel's horizontal bounds, then draws it. A one-pixel-high rectangle
        /// becomes a line, drawn with the border pen when there is one. Anything taller is filled
        /// and outlined. The matching label is drawn afterwards.
        /// </summary>
        private void DrawLine(IntersectionInfo info, Rectangle sharedPanelBounds, Graphics gr)
        {
            // Example: panel left 0 and line X −15 shift X to 0 and reduce Width by 15. A line
            // lying fully outside ends with width below 1 and is not drawn.
            int leftOverflow = (int)(sharedPanelBounds.Left - info.Rectangle.Left);
            if (leftOverflow > 0)
            {
                info.Rectangle.X += leftOverflow;
                info.Rectangle.Width -= leftOverflow;
            }

            int rightOverflow = (int)(info.Rectangle.Right - sharedPanelBounds.Right);
            if (rightOverflow > 0)
                info.Rectangle.Width -= rightOverflow;

            if (info.Rectangle.Width < 1f)
                return;

            if (info.Rectangle.Height == 1f)
            {
                if (info.BorderPen != null)
                    gr.DrawLine(info.BorderPen, info.Rectangle.X, info.Rectangle.Y, info.Rectangle.Right, info.Rectangle.Y);
                else
                    gr.DrawLine(info.Pen, info.Rectangle.X, info.Rectangle.Y, info.Rectangle.Right, info.Rectangle.Y);
            }
            else
            {
                gr.FillRectangle(info.Brush, info.Rectangle);
                // The border is inset by half the pen width at the top and bottom, so its stroke
                // stays inside the filled band.
                if (info.BorderPen != null)
                    gr.DrawRectangle(info.BorderPen, info.Rectangle.Left, info.Rectangle.Top + info.BorderPen.Width / 2f, info.Rectangle.Width, info.Rectangle.Height - info.BorderPen.Width);
            }

            // Labels sit at the line's right end for histogram position Left and at its left end
            // otherwise. DrawLabel then aligns the text on that X.
            float labelX = ContentSettings.Position == HistogramPosition.Left ? info.Rectangle.Right : info.Rectangle.Left;

            // The POC label is drawn only when enabled. VAH and VAL each check their own label's
            // flag.
            if (info.Type == IntersectionLineTypeState.POC && pocLabel.Enabled)
            {
                DrawLabel(gr, pocLabel.Brush, pocLabel.Text, pocLabel.GetFont(chart.BarsWidth, chart.BarsWidth), labelX, info.Rectangle.Top);
                return;
            }

            if (info.Type == IntersectionLineTypeState.VAH && vahLabel.Enabled || info.Type == IntersectionLineTypeState.VAL && valLabel.Enabled)
            {
                if (info.Type == IntersectionLineTypeState.VAH)
                {
                    DrawLabel(gr, vahLabel.Brush, vahLabel.Text, vahLabel.GetFont(chart.BarsWidth, chart.BarsWidth), labelX, info.Rectangle.Top);
                    return;
                }

                DrawLabel(gr, valLabel.Brush, valLabel.Text, valLabel.GetFont(chart.BarsWidth, chart.BarsWidth), labelX, info.Rectangle.Top);
            }
        }

        private void DrawLabel(Graphics gr, Brush brush, string text, Font font, float alignedX, float y)
        {
            SizeF size = gr.MeasureString(text, font);
            float x = ContentSettings.Position == HistogramPosition.Left ? alignedX - size.Width : alignedX;
            // Text is placed above the line by its measured height. For position Left, the text is
            // shifted left by its width so it ends at alignedX.
            gr.DrawString(text, font, brush, x, y - size.Height);
        }

        /// <summary>
        /// The pointer's text and vertical value depend on the price series' data type. Absolute
        /// keeps the price. Relative and Log convert the pointer position through the series'
        /// converters; for Relative, the text is priceValue formatted with the relative format and
        /// suffix. Any other type gives empty text and the raw price.
        /// </summary>
        private DrawPricePointer CreatePricePointer(double priceValue, ChartCashItemSeriesDataType dataType, SolidBrush brush)
        {
            double pointerValue = priceValue;
            string text = string.Empty;
            switch (dataType)
            {
                case ChartCashItemSeriesDataType.Absolute:
                    text = chart.Instrument.FormatPrice(priceValue);
                    break;
                case ChartCashItemSeriesDataType.Relative:
                    pointerValue = chart.mainPriceRenderer.cashSettings.relativeDataConverter.Calculate(priceValue);
                    text = priceValue.ToString(StringTable.RelativeValueFormat()) + StringTable.RelativeValueSuffix();
                    break;
                case ChartCashItemSeriesDataType.Log:
                    text = chart.Instrument.FormatPrice(priceValue);
                    pointerValue = chart.mainPriceRenderer.cashSettings.logDataConverter.Calculate(priceValue);
                    break;
            }
            return new DrawPricePointer(DrawPricePointerTypeEnum.Indicator, pointerValue, brush, null, text, null, null, null, -1, -1);
        }

        /// <summary>
        /// The integer values 0–4 are cast straight back to StepProfilePeriod by the Settings
        /// setter, so they must match that enum's values.
        /// </summary>
        private static List<SelectItem> GetStepPeriodItems()
        {
            return new List<SelectItem>
            {
                new SelectItem(loc._(StepProfilePeriod.Minute.GetDescription(), null, StringTable.LocalizationContext()), 0),
                new SelectItem(loc._(StepProfilePeriod.Hour.GetDescription(), null, StringTable.LocalizationContext()), 1),
                new SelectItem(loc._(StepProfilePeriod.Day.GetDescription(), null, StringTable.LocalizationContext()), 2),
                new SelectItem(loc._(StepProfilePeriod.Week.GetDescription(), null, StringTable.LocalizationContext()), 3),
                new SelectItem(loc._(StepProfilePeriod.Month.GetDescription(), null, StringTable.LocalizationContext()), 4)
            };
        }

        /// <summary>
        /// Maps the step period to a base period. Minute, and any value not listed, falls to
        /// BasePeriod.Minute.
        /// </summary>
        private BasePeriod GetBasePeriod()
        {
            switch (StepValue)
            {
                case StepProfilePeriod.Hour:
                    return BasePeriod.Hour;
                case StepProfilePeriod.Day:
                    return BasePeriod.Day;
                case StepProfilePeriod.Week:
                    return BasePeriod.Week;
                case StepProfilePeriod.Month:
                    return BasePeriod.Month;
                default:
                    return BasePeriod.Minute;
            }
        }

        /// <summary>
        /// Range request for one step: symbol, From/To, and the chart's filter, custom step, delta
        /// type, tick size, sessions and tick-data flag, with price levels always calculated.
        /// </summary>
        private VolumeAnalysisCalculationRequest CreateRequest(DateTime from, DateTime to, bool forceReload)
        {
            return new VolumeAnalysisCalculationRequest
            {
                Symbol = chart.Model.Symbol,
                FilteredVolume = chart.VolumeAnalysisRenderersSet.GeneralSettings.FilteredValue,
                CustomStep = chart.VolumeAnalysisRenderersSet.GeneralSettings.CustomStep,
                DeltaCalculationType = VolumeProfileUtils.ConvertToDeltaCalculationType(chart.VolumeAnalysisRenderersSet.GeneralSettings.DeltaCalculationType, chart.Model.Symbol),
                CustomTickSize = chart.Model.CustomTickSize,
                ForceReload = forceReload,
                SessionsContainer = CurrentSessionContainer,
                From = from,
                To = to,
                CalculatePriceLevels = true,
                ForceUsingTickData = chart.VolumeAnalysisRenderersSet.GeneralSettings.ForceUsingTicksData
            };
        }

        /// <summary>
        /// Same calculation options as CreateRequest, but without symbol or time range. It is
        /// applied to history that LoadSteps has already fetched.
        /// </summary>
        private VolumeAnalysisCalculationParameters CreateParameters(bool forceReload)
        {
            return new VolumeAnalysisCalculationParameters
            {
                FilteredVolume = chart.VolumeAnalysisRenderersSet.GeneralSettings.FilteredValue,
                CustomStep = chart.VolumeAnalysisRenderersSet.GeneralSettings.CustomStep,
                DeltaCalculationType = VolumeProfileUtils.ConvertToDeltaCalculationType(chart.VolumeAnalysisRenderersSet.GeneralSettings.DeltaCalculationType, chart.Model.Symbol),
                CustomTickSize = chart.Model.CustomTickSize,
                ForceReload = forceReload,
                SessionsContainer = CurrentSessionContainer,
                CalculatePriceLevels = true,
                ForceUsingTickData = chart.VolumeAnalysisRenderersSet.GeneralSettings.ForceUsingTicksData
            };
        }

        /// <summary>
        /// Runs on the thread pool. It reads nextStep when it runs, and a value left null by
        /// CancelLoading makes it throw inside the task.
        /// </summary>
        private IVolumeAnalysisCalculationTask CalculateNextStep()
        {
            IVolumeAnalysisCalculationTask task;
            nextStep.VolumeInfoTask = task = Core.Instance.VolumeAnalysis.CalculateProfile(CreateRequest(nextStep.Interval.From, nextStep.Interval.To, false));
            return task;
        }

        /// <summary>
        /// One profile step: its time interval and the calculation task whose Result Draw renders.
        /// </summary>
        private class StepInfo
        {
            public Interval<DateTime> Interval { get; set; }

            public IVolumeAnalysisCalculationTask VolumeInfoTask { get; set; }
        }

        /// <summary>
        /// Holds data already combined from minute bars. Progress stays null, so IsLoading sees it
        /// as finished and CancelLoading only calls its empty Dispose.
        /// </summary>
        private class CompletedCalculationTask : IVolumeAnalysisCalculationTask, IDisposable
        {
            public VolumeAnalysisData Result { get; set; }

            public IVolumeAnalysisCalculationProgress Progress { get; set; }

            public void Dispose()
            {
            }
        }
    }
}
