/*
 * A profile item whose date range is stored in a field. The range is set by the constructor, by
 * SetInterval, or by the From/To date settings the user edits. Reload is debounced: each call
 * cancels the pending token and starts a task that waits DelayBeforeReload milliseconds before
 * running the base reload, so only the last call of a quick burst loads data. GetSettings adds two
 * date pickers whose visibility follows the render check boxes. ApplySettings reads them back and
 * reloads when either one changed.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart;

using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using BusinessLayer;
using BusinessLayer.Abstractions.Misc;
using Plugins.Renderers.VolumeProfile;
using BusinessLayer.Utils;

public class ChartSideProfileRendererChartCustomRangeItem : ChartSideProfileRendererItem
{
    #region Fields

    private Interval<DateTime> interval;
    private CancellationTokenSource cancellationTokenSrc;
    
    #endregion

    #region Properties

    public override Interval<DateTime> CurrentInterval => interval;

    public override bool IsUpdateAllowed => false;

    /// <summary>
    /// Subclasses return false to neither offer nor apply the From/To pickers.
    /// </summary>
    public virtual bool AllowRangeSettings => true;

    /// <summary>
    /// This is the wait in milliseconds between a Reload call and the actual load. Subclasses may
    /// change it.
    /// </summary>
    protected virtual int DelayBeforeReload => 500;

    #endregion

    #region Constructor

    public ChartSideProfileRendererChartCustomRangeItem(
        string id,
        Chart chart,
        Interval<DateTime> interval,
        bool enabled,
        VolumeProfileContentSettings settings,
        ICurrentDateTimeProvider dateTimeProvider,
        Func<ISessionsContainer> getSessionsContainer)
        : base(id, chart, enabled, settings, dateTimeProvider, getSessionsContainer)
    {
        this.interval = interval;
    }

    #endregion

    #region Methods


    public void SetInterval(DateTime from, DateTime to)
    {
        // This only replaces the range and does not reload. Data for the new range is loaded on
        // the next Reload.
        this.interval = new Interval<DateTime>(from, to);
    }

    public override void Reload(bool forceReload)
    {
        // Cancelling the earlier source stops its pending delay, so that task never reaches
        // base.Reload. A burst of calls therefore ends in a single load.
        cancellationTokenSrc?.Cancel();
        cancellationTokenSrc?.Dispose();
        cancellationTokenSrc = null;

        // When loading is not allowed, the earlier pending reload has already been cancelled and
        // nothing new is scheduled.
        if (!IsLoadingAllowed)
            return;

        cancellationTokenSrc = new CancellationTokenSource();
        var cancellationToken = cancellationTokenSrc.Token;
        Task.Factory.StartNew(() =>
        {
            // If the token is cancelled during the delay, Wait throws and the task ends. The check
            // below catches a cancel that arrives just after the delay.
            Task.Delay(DelayBeforeReload, cancellationToken).Wait(cancellationToken);
            if (cancellationToken.IsCancellationRequested)
                return;

            // The base reload runs inside the started task, not synchronously in the caller of
            // Reload.
            base.Reload(forceReload);
        }, cancellationToken);
    }

    public override IList<SettingItem> GetSettings(List<SelectItem> fieldTypes, List<SelectItem> delta)
    {
        var settings = base.GetSettings(fieldTypes, delta);

        if (AllowRangeSettings)
        {
            // The From picker is shown only while the item is enabled. Its relation re-checks
            // visibility whenever either render check box changes.
            settings.Add(new SettingItemDateTime($"{Id}_FromDateTime", CurrentInterval.From)
            {
                Text = loc._("From:", null, g.qf.납넂()),
                Visible = Enabled,
                Relation = new SettingItemRelation(new Dictionary<string, IEnumerable<object>>
                                                   {
                                                       { Id + "_Visible", new List<object>() },
                                                       { Id + "_Visible2", new List<object>() },
                                                   },
                                                   _ =>
                                                   {
                                                       // Visibility copies the Checked state of whichever
                                                       // colour setting changed. Any other changed item
                                                       // leaves visibility as it was.
                                                       _.DependentItem.Visible = _.ChangedItem is
                                                           SettingItemColor settingColor
                                                           ? settingColor.Checked
                                                           : _.ChangedItem is SettingItemPairColor settingPairColor
                                                               ? settingPairColor.Checked
                                                               : _.DependentItem.Visible;

                                                       _.DependentItem.Update();
                                                       return true;
                                                   })
            });
            // The To picker also depends on the From picker, so it can keep To from falling before
            // From.
            settings.Add(new SettingItemDateTime($"{Id}_ToDateTime", CurrentInterval.To)
            {
                Text = loc._("To:", null, g.qf.납넂()),
                MinDate = CurrentInterval.From,
                Visible = Enabled,
                Relation = new SettingItemRelation(new Dictionary<string, IEnumerable<object>>
                                                   {
                                                       { Id + "_Visible", new List<object>() },
                                                       { Id + "_Visible2", new List<object>() },
                                                       { Id + "_FromDateTime", new List<object>() }
                                                   },
                                                   _ =>
                                                   {
                                                       _.DependentItem.Visible = _.ChangedItem is SettingItemColor settingColor
                                                           ? settingColor.Checked
                                                           : _.ChangedItem is SettingItemPairColor settingPairColor
                                                               ? settingPairColor.Checked
                                                               : _.DependentItem.Visible;

                                                       if (_.ChangedItem is SettingItemDateTime dateTimeStart)
                                                       {
                                                           var valueStart = dateTimeStart.GetValue<DateTime>();
                                                           var dependentItem = (SettingItemDateTime)_.DependentItem;
                                                           // Example: if From is moved three days past the
                                                           // current To, To is set to From plus one day.
                                                           // MinDate then blocks picking any earlier To.
                                                           if (dependentItem.GetValue<DateTime>() < valueStart)
                                                           {
                                                               dependentItem.Value = valueStart.AddDays(1);
                                                           }

                                                           dependentItem.MinDate = dateTimeStart.GetValue<DateTime>();
                                                       }

                                                       _.DependentItem.Update();
                                                       return true;
                                                   })
            });
        }

        return settings;
    }

    public override void ApplySettings(IList<SettingItem> settings)
    {
        base.ApplySettings(settings);

        if (AllowRangeSettings)
        {
            var isChanged = false;
            // Each picker found rebuilds the interval and keeps the other end. Applying From and
            // then To therefore yields both new values.
            if (settings.TryGetValue($"{Id}_FromDateTime", out DateTime fromDateTime))
            {
                isChanged = true;
                interval = new Interval<DateTime>(fromDateTime, CurrentInterval.To);
            }

            if (settings.TryGetValue($"{Id}_ToDateTime", out DateTime toDateTime))
            {
                isChanged = true;
                interval = new Interval<DateTime>(CurrentInterval.From, toDateTime);
            }

            // Nothing is reloaded when the item is disabled or neither date was present.
            if (Enabled && isChanged)
                Reload(false);
        }
    }

    #endregion
}
