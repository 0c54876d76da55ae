/*
 * Keeps a per-field minimum and maximum of volume-analysis values over price history, so callers
 * can scale values by time. It builds a cached calculator that matches the selected range mode and
 * rebuilds it from the attached HistoricalData. Events from that history only set request flags.
 * The polled ManageScaleByHistoricalVolumeValuesBasedOnRange method acts on those flags at most
 * once per second. It either rebuilds the calculator from the whole history or feeds it only the
 * newest item. GetMaxFromCachedHistory and GetMinFromCachedHistory read the current calculator by
 * field and time ticks, and settings expose the range mode.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using CachedVolumeAnalysisCalculator = Support.CachedVolumeAnalysisCalculator;
using GradientExtensions = Support.GradientExtensions;
using TimeZone = TradingPlatform.BusinessLayer.TimeZone;

namespace BookHeatMapSuport
{
    internal class ScaleToHistoryItemManager : ICustomizable, IDisposable
    {
        /// <summary>
        /// HandleSafely holds this true while a rebuild or update runs; the poll returns at once
        /// while it is set, so a poll arriving mid-run does nothing.
        /// </summary>
        private bool _anotherSettingTaskStarted = false;
        /// <summary>
        /// Set by progress and state events of the history's volume calculation; asks the next
        /// eligible poll for a full rebuild from all history items.
        /// </summary>
        private bool _isSettingsApplyRequrired = false;
        /// <summary>
        /// Set when a history item's volume analysis updates; asks the next eligible poll to feed
        /// only the newest item to the existing calculator.
        /// </summary>
        private bool _isFromCachedHistorySettingsApplyRequrired = false;
        /// <summary>
        /// Starts at MinValue so the first throttle check always passes; HandleSafely stamps it
        /// after each run.
        /// </summary>
        private DateTime _lastSettingsSet = DateTime.MinValue;
        /// <summary>
        /// Minimum gap between the end of one run and the next run started by the poll.
        /// </summary>
        private readonly TimeSpan _timeUnitToRender = TimeSpan.FromSeconds(1);

        /// <summary>
        /// Current calculator; it stays null until the first rebuild, and a rebuild sets it to null
        /// when no fields are set or the mode is unknown.
        /// </summary>
        private CachedVolumeAnalysisCalculator _gradientHistoryVFieldCalculator;
        /// <summary>
        /// Nullable so the constructor's first assignment of Full differs from null and is not
        /// skipped by the equality check; reading RangeMode before any assignment throws, as
        /// Nullable.Value does.
        /// </summary>
        private GradientExtensions.ScaleToHistoryItemMode? _rangeMode;
        private VolumeAnalysisField[] _dataSources;
        private HistoricalData _historicalData;

        internal GradientExtensions.ScaleToHistoryItemMode RangeMode
        {
            get { return _rangeMode.Value; }
            set
            {
                // Only a real change rebuilds; assigning the current mode again does nothing.
                if (_rangeMode == value)
                    return;

                _rangeMode = value;
                RecalculateScale();
            }
        }

        internal VolumeAnalysisField[] DataSources
        {
            get { return _dataSources; }
            set
            {
                // Every assignment rebuilds, even when the same array is assigned again.
                _dataSources = value;
                RecalculateScale();
            }
        }

        internal HistoricalData HistoricalData
        {
            get { return _historicalData; }
            set
            {
                // The old history is detached first so its events stop setting this manager's
                // flags; assigning null only detaches and keeps the current calculator.
                if (_historicalData != null)
                    UnsubscribeToHistoricalScaleByVolumeCache(_historicalData);

                _historicalData = value;

                if (_historicalData != null)
                {
                    SubscribeToHistoricalScaleByVolumeCache(value);
                    RecalculateScale();
                }
            }
        }

        internal ISessionsContainer SessionContainer { get; set; }

        internal TimeZone TimeZone { get; set; }

        internal GradientExtensions.VolumeStreamCalculationMode CalculationMode { get; set; }

        /// <summary>
        /// Compares elapsed ticks with one second. For example, last run stamped 12:00:00.4 and now
        /// 12:00:01.4 gives true, while now 12:00:01.3 gives false.
        /// </summary>
        protected bool IsDataOutDate => Core.Instance.TimeUtils.DateTimeUtcNow.Ticks - _lastSettingsSet.Ticks >= _timeUnitToRender.Ticks;

        protected bool HasHistoricalItems => HistoricalData != null && HistoricalData.Count > 0;

        /// <summary>
        /// RangeMode is assigned first so later getter calls work; its RecalculateScale call
        /// returns early because no history is attached yet.
        /// </summary>
        public ScaleToHistoryItemManager()
        {
            RangeMode = GradientExtensions.ScaleToHistoryItemMode.Full;
            CalculationMode = GradientExtensions.VolumeStreamCalculationMode.Bar;

        }

        #region Historical data target

        private void SubscribeToHistoricalScaleByVolumeCache(HistoricalData historicalData)
        {
            if (historicalData == null)
                return;

            historicalData.HistoryItemVolumeAnalysisUpdated += Hoc_AggregationUpdated;

            // Progress and state events are hooked only when the history exposes a progress
            // object; Unsubscribe mirrors the same condition.
            if (HistoricalData.VolumeAnalysisCalculationProgress != null)
            {
                historicalData.VolumeAnalysisCalculationProgress.ProgressChanged += Volume_ProgressChanged;
                historicalData.VolumeAnalysisCalculationProgress.StateChanged += Volume_VolumeCalculationStateChanged;
            }
        }

        private void UnsubscribeToHistoricalScaleByVolumeCache(HistoricalData historicalData)
        {
            if (historicalData == null)
                return;

            historicalData.HistoryItemVolumeAnalysisUpdated -= Hoc_AggregationUpdated;

            if (HistoricalData.VolumeAnalysisCalculationProgress != null)
            {
                historicalData.VolumeAnalysisCalculationProgress.ProgressChanged -= Volume_ProgressChanged;
                historicalData.VolumeAnalysisCalculationProgress.StateChanged -= Volume_VolumeCalculationStateChanged;
            }
        }

        private void Volume_VolumeCalculationStateChanged(object sender, VolumeAnalysisTaskEventArgs e)
        {
            // Only the Finished state requests a rebuild; every other state change is ignored.
            if (e.CalculationState == VolumeAnalysisCalculationState.Finished)
                _isSettingsApplyRequrired = true;
        }

        private void Volume_ProgressChanged(object sender, VolumeAnalysisTaskEventArgs e)
        {
            // Every progress step requests a rebuild; the one-second throttle in the poll limits
            // how often one actually runs.
            _isSettingsApplyRequrired = true;
        }

        private void Hoc_AggregationUpdated()
        {
            _isFromCachedHistorySettingsApplyRequrired = true;
        }

        #endregion

        #region Framework pool

        internal double GetMaxFromCachedHistory(VolumeAnalysisField field, long ticks)
        {
            // Gives NaN when no calculator exists yet, otherwise whatever the calculator reports
            // for that field and time.
            return _gradientHistoryVFieldCalculator?.GetMax(field, ticks) ?? double.NaN;
        }

        internal double GetMinFromCachedHistory(VolumeAnalysisField field, long ticks)
        {
            return _gradientHistoryVFieldCalculator?.GetMin(field, ticks) ?? double.NaN;
        }

        internal void RecalculateScale()
        {
            // With no history or an empty one, nothing happens and the existing calculator is
            // kept.
            if (!HasHistoricalItems)
                return;

            HandleSafely(SetupBasedOnHistoryItemFromScaleToHistoryItemManager);
        }

        private void UpdateScaleFromLastHistoryItem()
        {
            if (!HasHistoricalItems)
                return;

            HandleSafely(SetupBasedOnHistoryItemFromCachedHistoryFromScaleToHistoryItemManager);
        }

        /// <summary>
        /// Handles at most one request per call, and a full rebuild takes priority. Each flag is
        /// cleared before its action runs, so a failed run is retried only if a later event sets
        /// the flag again. A pending incremental request survives a full rebuild; for example, both
        /// flags set at once give a rebuild now and a newest-item update on a poll at least one
        /// second later.
        /// </summary>
        internal void ManageScaleByHistoricalVolumeValuesBasedOnRange()
        {
            if (_anotherSettingTaskStarted)
                return;

            if (_isSettingsApplyRequrired && IsDataOutDate)
            {
                _isSettingsApplyRequrired = false;

                RecalculateScale();
                return;
            }

            if (_isFromCachedHistorySettingsApplyRequrired && IsDataOutDate)
            {
                _isFromCachedHistorySettingsApplyRequrired = false;

                UpdateScaleFromLastHistoryItem();
                return;
            }
        }

        /// <summary>
        /// Detaches the history through the setter, which unsubscribes its events, disposes the
        /// calculator, and drops both pending requests.
        /// </summary>
        internal void OnChartLoaded()
        {
            HistoricalData = null;
            _gradientHistoryVFieldCalculator?.Dispose();
            _isSettingsApplyRequrired = false;
            _isFromCachedHistorySettingsApplyRequrired = false;
        }

        #endregion

        public IList<SettingItem> Settings
        {
            get { return GetSettings(); }

            // Applies only the range-mode item, and only when its value is a SelectItem; a missing
            // item leaves the mode unchanged, and a changed mode rebuilds through the RangeMode
            // setter.
            set
            {
                if (value.TryGetItemByName(AppResources.ScaleToHistoryItemModeSetting_Name, out var item))
                {
                    if (item.Value is SelectItem selectItem)
                        RangeMode = (GradientExtensions.ScaleToHistoryItemMode)selectItem.Value;
                }
            }
        }

        /// <summary>
        /// Builds one selector whose selected value is the current mode as an int, with the options
        /// Full, Visible, Weekly and Daily in that order, each labelled by its localized
        /// description; relation and separator group are attached as given.
        /// </summary>
        internal IList<SettingItem> GetSettings(SettingItemRelationVisibility relation = null, SettingItemSeparatorGroup separatorGroup = null)
        {
            var settings = new List<SettingItem>();

            settings.Add(new SettingItemSelectorLocalized(AppResources.ScaleToHistoryItemModeSetting_Name, new SelectItem(
                AppResources.ScaleToHistoryItemModeSetting_Title,
                (int)RangeMode
                ), new List<SelectItem> {
                new SelectItem(loc._(GradientExtensions.ScaleToHistoryItemMode.Full.GetDescription(), null, AppResources.LocalizationContext), (int)GradientExtensions.ScaleToHistoryItemMode.Full),
                new SelectItem(loc._(GradientExtensions.ScaleToHistoryItemMode.Visible.GetDescription(), null, AppResources.LocalizationContext), (int)GradientExtensions.ScaleToHistoryItemMode.Visible),
                new SelectItem(loc._(GradientExtensions.ScaleToHistoryItemMode.Weekly.GetDescription(), null, AppResources.LocalizationContext), (int)GradientExtensions.ScaleToHistoryItemMode.Weekly),
                new SelectItem(loc._(GradientExtensions.ScaleToHistoryItemMode.Daily.GetDescription(), null, AppResources.LocalizationContext), (int)GradientExtensions.ScaleToHistoryItemMode.Daily),
            })
            {
                Text = loc._(AppResources.ScaleToHistoryItemModeSetting_Text, null, AppResources.LocalizationContext),
                Relation = relation,
                SeparatorGroup = separatorGroup
            });

            return settings;
        }

        public void Dispose()
        {
            OnChartLoaded();
        }

        /// <summary>
        /// Returns null when no fields are set, and also for an unrecognized mode. Full uses one
        /// overall range per field; Visible and Daily bucket by day and Weekly by week, and only
        /// Daily passes the session container so items outside sessions are skipped.
        /// </summary>
        protected virtual CachedVolumeAnalysisCalculator GetRelevantCachedCalculator(GradientExtensions.ScaleToHistoryItemMode mode, GradientExtensions.VolumeStreamCalculationMode vfieldCalculationMode, VolumeAnalysisField[] fields, ISessionsContainer session, HistoricalData historicalData, TradingPlatform.BusinessLayer.TimeZone timeZone)
        {
            if (fields == null)
                return null;

            var fieldsToCalculate = new List<VolumeAnalysisField>();

            foreach (var field in fields)
            {
                // The calculators receive buy and sell volume in place of Delta, so Delta itself
                // never becomes a key. For example, fields [Delta, Volume] become [BuyVolume,
                // SellVolume, Volume].
                if (field == VolumeAnalysisField.Delta)
                {
                    fieldsToCalculate.Add(VolumeAnalysisField.BuyVolume);
                    fieldsToCalculate.Add(VolumeAnalysisField.SellVolume);
                }
                else
                    fieldsToCalculate.Add(field);
            }

            switch (mode)
            {
                case GradientExtensions.ScaleToHistoryItemMode.Full:
                    return new VolumeStreamCalculatorFromCachedHistory(vfieldCalculationMode, fieldsToCalculate.ToArray());
                case GradientExtensions.ScaleToHistoryItemMode.Visible:
                    return new VolumeStreamCalculator(fieldsToCalculate.ToArray(), vfieldCalculationMode, null, Period.DAY1, timeZone);
                case GradientExtensions.ScaleToHistoryItemMode.Weekly:
                    return new VolumeStreamCalculator(fieldsToCalculate.ToArray(), vfieldCalculationMode, null, Period.WEEK1, timeZone);
                case GradientExtensions.ScaleToHistoryItemMode.Daily:
                    return new VolumeStreamCalculator(fieldsToCalculate.ToArray(), vfieldCalculationMode, session, Period.DAY1, timeZone);
                default:
                    return null;
            }
        }

        /// <summary>
        /// Handle main calcs in the special manner because calc from history analysis is so long
        /// </summary>
        private void HandleSafely(Action action)
        {
            // The finally block always clears the busy flag and stamps the time, even after an
            // exception, so the one-second throttle also applies after a failed run.
            try
            {
                _anotherSettingTaskStarted = true;
                action?.Invoke();
            }
            catch (Exception ex)
            {
                // Exceptions are logged through the platform logger and not rethrown, so the poll
                // caller never sees them.
                Core.Instance.Loggers.Log(ex, AppResources.LogEventCore);
            }
            finally
            {
                _lastSettingsSet = Core.Instance.TimeUtils.DateTimeUtcNow;
                _anotherSettingTaskStarted = false;
            }
        }

        private void SetupBasedOnHistoryItemFromScaleToHistoryItemManager()
        {
            // The old calculator is disposed before being replaced; the replacement may be null,
            // and it is filled from every history item.
            _gradientHistoryVFieldCalculator?.Dispose();

            _gradientHistoryVFieldCalculator = GetRelevantCachedCalculator(
                RangeMode, CalculationMode, DataSources, SessionContainer, HistoricalData, TimeZone);

            if (_gradientHistoryVFieldCalculator != null && HistoricalData != null)
                _gradientHistoryVFieldCalculator.Reinit(HistoricalData);
        }

        private void SetupBasedOnHistoryItemFromCachedHistoryFromScaleToHistoryItemManager()
        {
            // Feeds only the newest item, index 0 counted from the end, to the existing
            // calculator; nothing happens before the first rebuild.
            if (_gradientHistoryVFieldCalculator != null)
                _gradientHistoryVFieldCalculator.Reinit(HistoricalData[0, SeekOriginHistory.End]);
        }
    }
}
