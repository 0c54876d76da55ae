/*
 * The base for one side volume profile on a chart. It holds an on/off state, colour settings and a
 * footprint, and starts an asynchronous profile calculation for the range each subclass defines in
 * CurrentInterval. Reload cancels any running task, checks that the item is enabled and the chart
 * has bars, stores a sort key, and requests a profile from the volume analysis core. Data and
 * HasData expose the task's result only while the item is enabled. Two colour check box settings
 * drive SetEnabled, and items order themselves by SortIndex.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart;

using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using BusinessLayer;
using BusinessLayer.Abstractions.Misc;
using Plugins.Renderers.VolumeProfile;
using Plugins.Renderers.VolumeProfile.Utils;
using BusinessLayer.Utils;

public abstract class ChartSideProfileRendererItem : IComparable<ChartSideProfileRendererItem>
{
    #region Fields

    private readonly string id;
    private bool enabled;
    private readonly VolumeProfileContentSettings contentSettings;
    private readonly VolumeProfileFootprint volumeProfileFootprint;
    
    protected readonly Chart Chart;
    protected ICurrentDateTimeProvider DateTimeProvider;

    /// <summary>
    /// This is the last started calculation. CancelLoading aborts it and drops the reference.
    /// </summary>
    private IVolumeAnalysisCalculationTask task;
    
    private long sortIndex;

    /// <summary>
    /// When this delegate returns null, the chart model's sessions container is used instead.
    /// </summary>
    private Func<ISessionsContainer> getSessionsContainer;

    #endregion

    #region Properties

    public string Id => id;
    public bool Enabled { get => enabled; private set => enabled = value; }
    public VolumeProfileContentSettings ContentSettings => contentSettings;
    public VolumeProfileFootprint VolumeProfileFootprint => volumeProfileFootprint;

    public VolumeAnalysisData Data
    {
        get
        {
            if (!Enabled)
                return null;
            return task?.Result;
        }
    }

    /// <summary>
    /// This is true only when the item is enabled and the result has at least one price level.
    /// </summary>
    public bool HasData => Enabled && task?.Result?.PriceLevels != null && task.Result.PriceLevels.Count != 0;

    /// <summary>
    /// A null task counts as not loading, so an item whose task was cancelled reports false.
    /// </summary>
    public bool IsLoading => task != null && task.Progress.State != VolumeAnalysisCalculationState.Completed;

    protected bool IsLoadingAllowed
    {
        get
        {
            if (!Enabled)
                return false;

            var mainCashItem = Chart.MainCashItemSeries;
            return mainCashItem != null && mainCashItem.Count > 0;
        }
    }

    protected internal long SortIndex { get => sortIndex; protected set => sortIndex = value; }

    public abstract Interval<DateTime> CurrentInterval { get; }
    public abstract bool IsUpdateAllowed { get; }
    #endregion

    #region Constructor

    public ChartSideProfileRendererItem(string id, Chart chart, bool enabled, VolumeProfileContentSettings settings, ICurrentDateTimeProvider dateTimeProvider, Func<ISessionsContainer> getSessionsContainer)
    {
        this.id = id;
        this.Chart = chart;
        this.enabled = enabled;
        this.contentSettings = settings;
        this.DateTimeProvider = dateTimeProvider;

        this.volumeProfileFootprint = new VolumeProfileFootprint();
        this.VolumeProfileFootprint.ContentSettings.Add(contentSettings);
        this.VolumeProfileFootprint.GeneralContentSettings.Enabled = false;
        this.getSessionsContainer = getSessionsContainer;
    }

    #endregion

    #region Methods

    /// <summary>
    /// Reload data
    /// </summary>
    public virtual void Reload(bool forceReload)
    {
        // Cancelling first means that a disabled item, or one on an empty chart, ends up with no
        // running task.
        CancelLoading();
        
        if (!IsLoadingAllowed)
            return;

        // Example: a 2-hour range that started 2 hours ago gives 4 hours of ticks, and a 10-hour
        // range that started 10 hours ago gives 20 hours. Older, longer ranges therefore get
        // larger keys. The time comes from the core clock, not DateTimeProvider.
        SortIndex = (Core.Instance.TimeUtils.DateTimeUtcNow - this.CurrentInterval.From).Ticks + (CurrentInterval.Max - CurrentInterval.Min).Ticks;// full interval must be rendered on top

        task = CalculateData(forceReload);
    }

    /// <summary>
    /// Cancel loading
    /// </summary>
    public void CancelLoading()
    {
        // An already aborted task is not cleared, so task stays non-null in that case.
        if (task != null && !task.Progress.IsAborted)
        {
            task.Progress.AbortLoading();
            task = null;
        }
    }

    public virtual void TryUpdate()
    {
        // Nothing happens while the provider's current time is still inside the range. Once the
        // time falls outside the range, the item reloads.
        if (CurrentInterval.Contains(DateTimeProvider.DateTimeUtcNow))
            return;

        Reload(false);
    }

    /// <summary>
    /// Set enabled and reload if true
    /// </summary>
    public void SetEnabled(bool value)
    {
        // A repeated value does nothing, so two check boxes applying the same state cause at most
        // one reload.
        if (Enabled == value)
            return;

        Enabled = value;

        if (Enabled)
        {
            Reload(false);
        }
        else
        {
            CancelLoading();
        }
    }

    /// <summary>
    /// Calculate chart data
    /// </summary>
    private IVolumeAnalysisCalculationTask CalculateData(bool forceReload)
    {
        // Most request values come from the chart's shared volume analysis settings. Only the
        // range, the force flag and the sessions container differ per item.
        return Core.Instance.VolumeAnalysis.CalculateProfile(new VolumeAnalysisCalculationRequest
        {
            Symbol = Chart.Instrument,
            From = CurrentInterval.From,
            To = CurrentInterval.To,
            FilteredVolume = Chart.VolumeAnalysisRenderersSet.GeneralSettings.FilteredValue,
            CustomStep = Chart.VolumeAnalysisRenderersSet.GeneralSettings.CustomStep,
            DeltaCalculationType = VolumeProfileUtils.ConvertToDeltaCalculationType(Chart.VolumeAnalysisRenderersSet.GeneralSettings.DeltaCalculationType, Chart.Instrument),
            CustomTickSize = Chart.Model.CustomTickSize,

            ForceReload = forceReload,

            SessionsContainer = getSessionsContainer?.Invoke() ?? Chart.Model.SessionsContainer,

            CalculatePriceLevels = true,
            ForceUsingTickData = Chart.VolumeAnalysisRenderersSet.GeneralSettings.ForceUsingTicksData
        });
    }

    public override string ToString()
        => $"{this.Id}{g.qf.낭냔()}{this.Enabled}";

    public void UpdateDateTimeProvider(ICurrentDateTimeProvider dateTimeProvider)
    {
        if (dateTimeProvider == null)
            return;

        // A shifted provider is kept and updated in place from the new one instead of being
        // replaced.
        if (this.DateTimeProvider is ShiftedDateTimeProvider shiftedDateTimeProvider)
            shiftedDateTimeProvider.Update(dateTimeProvider);
        else
            this.DateTimeProvider = dateTimeProvider;
    }
    #endregion

    #region Settings

    public virtual IList<SettingItem> GetSettings(List<SelectItem> fieldTypes, List<SelectItem> delta)
    {
        var settings = new List<SettingItem>();

        // The single colour shows for non-delta field types and the pair colour for delta types.
        // Both depend on the same controlling setting.
        settings.Add(new SettingItemColor($"{Id}_Visible", contentSettings.VolumeColor)
        {
            Text = loc._(Id, null, "Render"),
            Checked = Enabled,
            WithCheckBox = true,
            Relation = new SettingItemRelationVisibility(g.qf.낭낻(), fieldTypes.Except(delta).ToArray())
        });

        settings.Add(new SettingItemPairColor($"{Id}_Visible2", new PairColor(contentSettings.DeltaPositiveColor, contentSettings.DeltaNegativeColor, loc.key(g.qf.낭낟()), loc._(g.qf.낭냆(), null, "Render")), 0)
        {
            Text = loc._(Id, null, "Render"),
            Checked = Enabled,
            WithCheckBox = true,
            Relation = new SettingItemRelationVisibility(g.qf.낭낻(), delta.ToArray())
        });

        return settings;
    }

    public virtual void ApplySettings(IList<SettingItem> settings)
    {
        // The whole list is stored before any individual values are read.
        contentSettings.Settings = settings;

        if (settings.TryGetItemByName($"{Id}_Visible", out var settItem))
        {
            var color = (Color) settItem.Value;

            var settColor = (SettingItemColor) settItem;
            // Both check boxes feed SetEnabled. When both are present, the delta one is applied
            // last, so its state wins.
            if (settColor.WithCheckBox)
                SetEnabled(settColor.Checked);

            contentSettings.VolumeColor = color;
            // Trade and volume colours both take the one picked colour.
            contentSettings.TradeColor = color;
        }

        if (settings.TryGetItemByName($"{Id}_Visible2", out var settItem2))
        {
            var deltaColor = (PairColor) settItem2.Value;

            var settColor = (SettingItemPairColor) settItem2;
            contentSettings.DeltaPositiveColor = deltaColor.Color1;
            contentSettings.DeltaNegativeColor = deltaColor.Color2;

            if (settColor.WithCheckBox)
                SetEnabled(settColor.Checked);
        }
    }
    #endregion

    #region IComparable implementation

    public int CompareTo(ChartSideProfileRendererItem other)
    {
        // A null other sorts before this item.
        if (other == null)
            return 1;

        return this.SortIndex.CompareTo(other.SortIndex);
    }
    #endregion
}
