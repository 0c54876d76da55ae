/*
 * Builds and maintains TPO market profiles over the loaded bar history, one profile per time
 * frame, where frames come from trading sessions or from a period generator. RecalculateProfiles
 * builds the list, either from the first bar or by appending from a given bar, and the bar update
 * and new bar handlers extend the last profile or start a new one. Users can merge neighboring
 * profiles or split one at a bar. These layouts are saved as ProfileInitItem records through the
 * Settings property, or per symbol in OnBeforeReload, and replayed after the next history load in
 * OnApplyHistoricalData. Edits to Profiles are made under syncRoot.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.BusinessLayer.Utils.IntervalGeneration;
using TradingPlatform.PresentationLayer.Plugins.Common;
using TradingPlatform.PresentationLayer.Renderers.Chart;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.TPO;

/// <summary>
/// Chart cache item holding the TPO profiles for one chart; it is ICustomizable so that the user's
/// profile layout can be saved and restored through Settings.
/// </summary>
public class TPOChartCasheItem : CashItem, ICustomizable
{
    #region Fields

    /// <summary>
    /// Source of the step, value area percent, sessions, time zone and initial balance range used
    /// by every recalculation; it must be set before history is applied, since
    /// OnApplyHistoricalData dereferences it.
    /// </summary>
    private TPOChartSettings tpoChartSettings;
    private VolumeAnalysisRenderersGeneralSettings volumeAnalysisGeneralSettings;

    /// <summary>
    /// Profiles in time order from left to right: RecalculateProfiles appends them in bar order,
    /// and merge and split insert at the position of the profiles they replace. RecalculateProfiles
    /// can replace the whole list.
    /// </summary>
    public List<TPOChartItem> Profiles = new List<TPOChartItem>();

    /// <summary>
    /// Layouts saved per symbol when the chart switches to another instrument, so they can be
    /// restored on switching back.
    /// </summary>
    private Dictionary<Symbol, List<ProfileInitItem>> profileInitItem =
        new Dictionary<Symbol, List<ProfileInitItem>>();

    /// <summary>
    /// Set by merge and split, and cleared when RecalculateProfiles finishes a build.
    /// </summary>
    private bool hasMergeModifications;
    /// <summary>
    /// Layout waiting to be replayed after the next history load; set by the Settings setter or
    /// OnBeforeReload, and consumed once in OnApplyHistoricalData.
    /// </summary>
    private List<ProfileInitItem> applyHistoricalDataProfileItems;
    /// <summary>
    /// Profile multiplier and period in effect at the last history apply; OnBeforeReload compares
    /// them with current settings to decide whether a saved layout still fits.
    /// </summary>
    private int applyHistoricalProfilePeriodMultiplier;
    private BasePeriod applyHistoricalProfilePeriod;
    /// <summary>
    /// Set by ClearState so that the next reload of the same symbol does not carry the current
    /// layout forward.
    /// </summary>
    private bool forceClearState;

    private readonly object syncRoot;

    #endregion

    #region Properties

    public TPOChartSettings TPOChartSettings
    {
        get => this.tpoChartSettings;
        set => this.tpoChartSettings = value;
    }

    public VolumeAnalysisRenderersGeneralSettings VolumeAnalysisGeneralSettings
    {
        get => this.volumeAnalysisGeneralSettings;
        set => this.volumeAnalysisGeneralSettings = value;
    }

    public bool HasMergeModifications
    {
        get => this.hasMergeModifications;
        private set => this.hasMergeModifications = value;
    }

    /// <summary>
    /// Last profile in time order, or null when there are none; live bar updates only touch this
    /// one.
    /// </summary>
    private TPOChartItem CurrentProfile => this.Profiles.LastOrDefault();

    #endregion

    #region Ctor

    public TPOChartCasheItem()
    {
        this.syncRoot = new object();
        this.Profiles = new List<TPOChartItem>();
    }

    #endregion

    #region Overrides of CashItem

    /// <summary>
    /// Rebuilds default profiles with automatic step correction, then replays a pending layout on
    /// top of them. The layout is replayed only when the symbol is in the Real state; otherwise it
    /// stays pending for a later apply.
    /// </summary>
    protected override void OnApplyHistoricalData()
    {
        base.OnApplyHistoricalData();
        this.RecalculateProfiles(true);

        if (this.applyHistoricalDataProfileItems != null && this.historicalData != null &&
            this.historicalData.Symbol is {State: BusinessObjectState.Real}
           )
        {
            var dataItems = this.applyHistoricalDataProfileItems;
            // Cleared before replaying, so the same layout is not applied twice and a later reload
            // can queue a new one.
            this.applyHistoricalDataProfileItems = null;

            this.ApplyHistoryItems(dataItems);
        }

        // Snapshot of the profile period used for this build, checked by the next OnBeforeReload.
        this.applyHistoricalProfilePeriodMultiplier = this.TPOChartSettings.ProfileKoeficient;
        this.applyHistoricalProfilePeriod = this.TPOChartSettings.ProfilePeriod;
    }

    /// <summary>
    /// Decides before history is reloaded which profile layout, if any, should be replayed
    /// afterwards.
    /// </summary>
    protected override void OnBeforeReload(HistoryRequestParameters request)
    {
        base.OnBeforeReload(request);

        try
        {
            bool isSameSymbol = this.historicalData != null && this.historicalData.Symbol == request.Symbol;

            // A different Symbol object with the same name and connection id still counts as the
            // same instrument, so a recreated symbol keeps its layout.
            if (!isSameSymbol && this.historicalData is not null &&
                this.historicalData.Symbol.Name == request.Symbol.Name &&
                this.historicalData.Symbol.ConnectionId == request.Symbol.ConnectionId)
            {
                isSameSymbol = true;
            }

            if (isSameSymbol)
            {
                // Current profiles are preserved only when all of the following hold: nothing is
                // already pending (for example from the Settings setter), the bar aggregation
                // period is unchanged, the profile period and multiplier match the last apply, and
                // ClearState was not called. Otherwise the profiles are rebuilt from default
                // frames.
                if ((this.historicalData != null && isSameSymbol) && (this.applyHistoricalDataProfileItems == null) &&
                    ((HistoryAggregationTime)this.historicalData.Aggregation).Period == ((HistoryAggregationTime)request.Aggregation).Period &&
                    (this.historicalData == null ||
                     this.applyHistoricalProfilePeriodMultiplier == this.TPOChartSettings.ProfileKoeficient &&
                     this.applyHistoricalProfilePeriod == this.TPOChartSettings.ProfilePeriod) &&
                    !this.forceClearState)
                {
                    // if symbol, aggregation period and profile period are unchanged
                    // than save current profiles to restore them in OnApplyHistoricalData
                    this.applyHistoricalDataProfileItems = this.GetHistoryItems();
                }
            }
            else
            {
                // copy current profiles to historicalData.Symbol

                if (this.historicalData != null)
                {
                    // Saves the outgoing symbol's layout, overwriting any earlier entry for it.
                    this.profileInitItem[this.historicalData.Symbol] = this.GetHistoryItems();
                }

                // restore profiles for new symbol
                if (this.profileInitItem.ContainsKey(request.Symbol))
                {
                    // When the new symbol has no saved entry, whatever layout is already pending
                    // is left as it is.
                    this.applyHistoricalDataProfileItems = this.profileInitItem[request.Symbol];
                }
            }

            // Reset on every reload, so ClearState affects only the next one.
            this.forceClearState = false;
        }
        catch (Exception e)
        {
            Core.Instance.Loggers.Log(e);
        }
    }

    #endregion

    #region Profiles

    /// <summary>
    /// Builds profiles by assigning bars to time frames. With resetIndex 0 a fresh list is built
    /// from the first bar. With a larger resetIndex, profiles are appended to the existing list
    /// starting at that bar. The automatic step correction runs only when requested and the user
    /// has not chosen a custom step.
    /// </summary>
    public void RecalculateProfiles(bool allowCustomStepCorrection, int resetIndex = 0)
    {
        lock (this.syncRoot)
        {
            if (allowCustomStepCorrection && this.TPOChartSettings.UseCustomStep)
                allowCustomStepCorrection = false;
            
            // With resetIndex above zero this is the live list itself, so earlier profiles are
            // kept untouched.
            var profiles = (resetIndex == 0) ? new List<TPOChartItem>() : Profiles;

            try
            {
                if (this.historicalData != null && this.historicalData.Count > 0)
                {
                    // Index 0 from Begin is the first bar and index 0 from End is the last bar;
                    // the frames cover from the first bar's left time to the last bar's right
                    // edge.
                    var leftDateTime = this.historicalData[0, SeekOriginHistory.Begin].TimeLeft;
                    var rightDateTime = new DateTime(this.historicalData[0, SeekOriginHistory.End].TicksRight, DateTimeKind.Utc);

                    // Starting at -1 makes the first bar that falls in any frame open a profile,
                    // including the bar at resetIndex when appending.
                    long currentProfileKey = -1;
                    TPOChartItem tpoProfile = null; //current Profile Info
                    int tpoProfileLeftIndex = -1; //current Profile Bar index

                    var intervals = GetTimeFrames(leftDateTime, rightDateTime);

                    if (allowCustomStepCorrection)
                    {
                        try
                        {

                            // For each frame, slot 0 tracks the highest high and slot 1 the lowest
                            // low; they are seeded with MinValue and MaxValue so the first bar
                            // sets both.
                            var intervalDayStepData = new Dictionary<long, double[]>(); //0-R , 1-L
                            int customStep = TPOChartSettings.CustomStep;
                            
                            for (int i = resetIndex; i < this.historicalData.Count; i++)
                            {
                                var item = this.historicalData[i, SeekOriginHistory.Begin];
                                // Bars outside every frame are skipped here and do not affect the
                                // range.
                                var profileKey = intervals.FindIndex(a => a.From <= item.TimeLeft && item.TimeLeft < a.To);
                                if (profileKey != -1)
                                {
                                    double[] profData;

                                   if (!intervalDayStepData.TryGetValue(profileKey, out profData))
                                        intervalDayStepData[profileKey] = profData = new double[] { double.MinValue, double.MaxValue};

                                    profData[0] = Math.Max(profData[0],item[PriceType.High]);
                                    profData[1] = Math.Min(profData[1],item[PriceType.Low]);
                                }
                            }

                            // Average number of price levels per frame at the current step: range
                            // divided by tick size times step. Example: range 200, tick 0.25, step
                            // 4 gives 200 / 1 = 200 levels.
                            double avergeLevelPerDay = 0;
                            foreach (var interval in intervalDayStepData.Values)
                            {
                                avergeLevelPerDay += (interval[0] - interval[1]) / (this.historicalData.Symbol.TickSize * TPOChartSettings.CustomStep);
                            }
                            avergeLevelPerDay /= intervalDayStepData.Count;

                            // A coarse step that gives fewer than 50 levels is converted back to
                            // step 1, by multiplying the level count by the old step. Example: 30
                            // levels at step 4 becomes 120 levels at step 1, which stays under
                            // 150.
                            if (avergeLevelPerDay < 50 && customStep > 1)
                            {
                                avergeLevelPerDay *= customStep;
                                customStep = 1;
                            }

                            // Each pass widens the step tenfold until at most 150 levels remain.
                            // Example: 200 levels at step 4 becomes step 40 with 20 levels.
                            while (avergeLevelPerDay >150)
                            {
                                customStep *= 10;
                                avergeLevelPerDay /= 10;
                            }

                            // Written back into the shared settings, so later splits, merges and
                            // live updates use the corrected step.
                            TPOChartSettings.CustomStep = customStep;
                        }
                        catch (Exception ex)
                        {
                            Core.Instance.Loggers.Log(ex);
                        }
                    }


                    for (int i = resetIndex; i < this.historicalData.Count; i++)
                    {
                        var item = this.historicalData[i, SeekOriginHistory.Begin];
                        var itemTime =  item.TimeLeft;

                       
                        // For build periods at or above UpDown, a bar with a right edge is placed
                        // by its midpoint time; otherwise it is placed by its left time.
                        if ((int)TPOChartSettings.BuildFromPeriod >= (int)HistoryType.UpDown && item.TicksRight != 0)
                        {

                            itemTime = new DateTime((item.TicksLeft + item.TicksRight) / 2, DateTimeKind.Utc);
                        }

                        var profileKey = intervals.FindIndex(a => a.From <= itemTime && itemTime < a.To);

                         // A bar in a different frame closes the previous profile at the bar
                         // before it and opens a new one. Bars that match no frame do not close
                         // the current profile, so they stay inside its index range.
                         if (profileKey != -1 && profileKey != currentProfileKey)
                        {
                            // previous profile have enother time frame and should be finished
                            tpoProfile?.Recalculate(this.historicalData, tpoProfileLeftIndex, i - 1, TPOChartSettings.CustomStep, this.TPOChartSettings.ValueAreaPercent,
                                this.TPOChartSettings.Model.SessionsContainer, this.TPOChartSettings.InitialBalanceRange);

                            tpoProfile = new TPOChartItem(
                                intervals[profileKey].From,
                                intervals[profileKey].To,
                                TPOChartSettings);

                            profiles.Add(tpoProfile);

                            currentProfileKey = profileKey;
                            tpoProfileLeftIndex = i;
                        }
                    }

                    // The last open profile runs to the last loaded bar.
                    tpoProfile?.Recalculate(this.historicalData, tpoProfileLeftIndex, this.historicalData.Count - 1, TPOChartSettings.CustomStep, this.TPOChartSettings.ValueAreaPercent,
                        this.TPOChartSettings.Model.SessionsContainer, this.TPOChartSettings.InitialBalanceRange);
                }
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }

            // Assigned even after a logged exception, so a partially built list can replace the
            // old one.
            this.Profiles = profiles;
            this.HasMergeModifications = false;
        }
    }

    /// <summary>
    /// Keeps every profile's boundaries and recomputes only its contents, for example after display
    /// settings change.
    /// </summary>
    public void RecalculateExistingProfiles()
    {
        lock (this.syncRoot)
        {
            foreach (var profile in Profiles)
            {
                RecalculateProfile(profile);
            }
        }
    }

    /// <summary>
    /// Clears and rebuilds one profile over its existing LeftIndex to RightIndex range with the
    /// current settings.
    /// </summary>
    private void RecalculateProfile(TPOChartItem profile)
    {
        if (profile != null)
        {
            profile.Clear();
            profile.Recalculate(this.historicalData, profile.LeftIndex, profile.RightIndex, TPOChartSettings.CustomStep,
                this.TPOChartSettings.ValueAreaPercent, this.TPOChartSettings.Model.SessionsContainer, this.TPOChartSettings.InitialBalanceRange);
        }
    }

    #region Overrides of CashItem

    /// <summary>
    /// Updates to the forming bar only affect the last profile; bars that a configured sessions
    /// container does not contain are ignored.
    /// </summary>
    protected override void HistoricalData_HistoryItemUpdated(object sender, HistoryEventArgs e)
    {
        base.HistoricalData_HistoryItemUpdated(sender, e);

        if (this.TPOChartSettings.Model.SessionsContainer is not null &&
            !this.TPOChartSettings.Model.SessionsContainer.Contains(e.HistoryItem))
            return;

        lock (this.syncRoot)
        {
            var profile = CurrentProfile;
            if (profile == null) return;
            profile.RecalculatePartial(this.historicalData, false, TPOChartSettings.CustomStep, this.TPOChartSettings.ValueAreaPercent,
                this.TPOChartSettings.Model.SessionsContainer, this.TPOChartSettings.InitialBalanceRange);
        }
    }

    protected override void HistoricalData_NewHistoryItem(object sender, HistoryEventArgs e)
    {
        base.HistoricalData_NewHistoryItem(sender, e);

        if (this.TPOChartSettings.Model.SessionsContainer is not null &&
            !this.TPOChartSettings.Model.SessionsContainer.Contains(e.HistoryItem))
            return;

        try
        {
            // If no profiles exist yet, a full build with step correction is done before the new
            // bar is handled.
            if (CurrentProfile == null) // fail catch
                RecalculateProfiles(true);
        }
        catch (Exception e1)
        {
           Core.Instance.Loggers.Log(e1); 
        }

        // A bar at or past the last profile's right time starts a new frame: only the last bar is
        // processed and a new profile is appended. The session check below is skipped in this
        // case.
        if (CurrentProfile != null && e.HistoryItem.TimeLeft >= CurrentProfile.RightTime)
        {
            
            RecalculateProfiles(false, this.historicalData.Count-1);
            return;
        }
        else
        {
            // current profile item allow recalculate partially
            lock (this.syncRoot)
            {
                var profile = CurrentProfile;
                if (profile != null)
                {
                    profile.RecalculatePartial(this.historicalData, true, TPOChartSettings.CustomStep, this.TPOChartSettings.ValueAreaPercent,
                        this.TPOChartSettings.Model.SessionsContainer, this.TPOChartSettings.InitialBalanceRange);
                }
            }
        }

        // With two or more primary sessions, the session of the new bar is compared with that of
        // the bar before it (index 1 from End). If they differ, the last profile is split at the
        // new bar so the new session gets its own profile. The split is skipped when the new bar
        // already starts a profile.
        if (this.SessionCanBeAppliedToCurrentProfileSettings)
        {
            var newItemSession = this.TPOChartSettings.Model.SessionsContainer.GetSessionForDate(e.HistoryItem.TimeLeft);
            var firstItemSession = this.TPOChartSettings.Model.SessionsContainer.GetSessionForDate(this.historicalData[1, SeekOriginHistory.End].TimeLeft);
            if(!ReferenceEquals(newItemSession, firstItemSession))
            {
                var profileEndIndex = this.historicalData.Count - 1;
                if (AllowSplitByBar(profileEndIndex) != null)
                    this.SplitByBar(profileEndIndex, -1, true, true, false);
            }
        }
    }

    /// <summary>
    /// Drops each profile's cached volume data without rebuilding the profiles.
    /// </summary>
    public void ClearVolumeInfoCache()
    {
        try
        {
            foreach (var item in this.Profiles)
            {
                item.ClearVolumeCache();
            }
        }
        catch (Exception e)
        {
            Core.Instance.Loggers.Log(e);
        }
    }

    #endregion

    #endregion

    #region Merge

    /// <summary>
    /// Merge two profiles into one
    /// </summary>
    public TPOChartItem Merge(TPOChartItem item, bool next = true)
    {
        // The combined profile spans from the earlier profile's left time to the later one's right
        // time, and takes its state and POC ray from the clicked item. It is computed outside the
        // lock and only swapped in under it. When AllowMerge finds no neighbor, indexing with -1
        // throws, the catch logs it, and null is returned.
        if (item == null)
            return null;

        try
        {
            int index1 = this.Profiles.IndexOf(item);
            int index2 = AllowMerge(item, next);

           
            int a = Math.Min(index1, index2);
            int b = Math.Max(index1, index2);

            var pt = this.Profiles[a];
            var p2 = this.Profiles[b];
            var profile = new TPOChartItem(pt.LeftTime, p2.RightTime, TPOChartSettings)
            {
                State = item.State,
                POCRay = item.POCRay
            };

            profile.Recalculate(historicalData, pt.LeftIndex, p2.RightIndex, TPOChartSettings.CustomStep, this.TPOChartSettings.ValueAreaPercent, this.TPOChartSettings.Model.SessionsContainer,
                this.TPOChartSettings.InitialBalanceRange);
            lock (this.syncRoot)
            {
                this.Profiles.Remove(pt);
                this.Profiles.Remove(p2);
                // After both are removed, inserting at the lower index puts the merged profile
                // where the earlier one stood.
                this.Profiles.Insert(a, profile);
            }

            HasMergeModifications = true;
            return profile;
        }
        catch (Exception e)
        {
            Core.Instance.Loggers.Log(e, "#TPOChartItem.Merge (PresentationLayer)");
        }

        return null;
    }

    /// <summary>
    /// Merge one or more profiles into one
    /// </summary>
    public void Merge(List<TPOChartItem> items)
    {
        // The items are expected to be consecutive entries of Profiles starting at items[0].
        // RemoveRange removes items.Count entries from that position whatever they are, and the
        // result takes its state and POC ray from the first item.
        if (items == null)
            return;

        if (!items.Any())
            return;

        try
        {
            int firstIndex = this.Profiles.IndexOf(items[0]);
            if (firstIndex == -1)
                return;

            TPOChartItem left = items[0];
            TPOChartItem right = items[items.Count - 1];
            var profile = new TPOChartItem(left.LeftTime, right.RightTime, TPOChartSettings)
            {
                State = left.State,
                POCRay = left.POCRay
            };

            profile.Recalculate(historicalData, left.LeftIndex, right.RightIndex, TPOChartSettings.CustomStep, this.TPOChartSettings.ValueAreaPercent,
                this.TPOChartSettings.Model.SessionsContainer, this.TPOChartSettings.InitialBalanceRange);
            lock (this.syncRoot)
            {
                this.Profiles.RemoveRange(firstIndex, items.Count);
                this.Profiles.Insert(firstIndex, profile);
            }

            HasMergeModifications = true;
        }
        catch (Exception e)
        {
            Core.Instance.Loggers.Log(e, "#TPOChartItem.Merge (PresentationLayer)");
        }
    }

    /// <summary>
    /// Returns the index of the following profile (when next is true) or the preceding one, or -1
    /// when the item is not in the list or has no neighbor on that side.
    /// </summary>
    public int AllowMerge(TPOChartItem item, bool next = true)
    {
        if (item == null)
            return -1;

        int index = this.Profiles.IndexOf(item);
        if (index == -1)
            return -1;

        if (next)
        {
            if (index >= this.Profiles.Count - 1)
                return -1;

            return index + 1;
        }

        if (index == 0)
            return -1;

        return index - 1;
    }

    #endregion

    #region Split

    /// <summary>
    /// Splits the profile that contains barIndex into a left part (LeftIndex to barIndex-1) and a
    /// right part (barIndex to RightIndex), and returns the right part. By default the left part
    /// ends at the previous bar's right edge and the right part starts at the split bar's left
    /// time. Given originalTime, the right part starts exactly there and the left part ends one
    /// tick earlier. When a part is not fully recalculated, RecalculateMinimum is run on it
    /// instead. With continious set, the right part's letters continue from the left part.
    /// </summary>
    public TPOChartItem SplitByBar(int barIndex, long originalTime = -1, bool recalculateLeftProfile = true, bool recalculateRightProfile = true, bool continious = false)
    {
        try
        {
            var item = AllowSplitByBar(barIndex);
            if (item == null)
                return null;

            int index = this.Profiles.IndexOf(item);

            var leftItem = (HistoryItem)this.historicalData[barIndex - 1, SeekOriginHistory.Begin];
            var rightItem = (HistoryItem)this.historicalData[barIndex, SeekOriginHistory.Begin];

            var leftProfile = new TPOChartItem(item.LeftTime, new DateTime(originalTime == -1 ? leftItem.TicksRight : originalTime - 1, DateTimeKind.Utc), TPOChartSettings, item.StartLetterIndex)
            {
                State = item.State,
                POCRay = item.POCRay
            };
            if (recalculateLeftProfile)
            {
                leftProfile.Recalculate(historicalData, item.LeftIndex, barIndex - 1, TPOChartSettings.CustomStep, this.TPOChartSettings.ValueAreaPercent,
                    this.TPOChartSettings.Model.SessionsContainer, this.TPOChartSettings.InitialBalanceRange);
            }
            else
            {
                leftProfile.RecalculateMinimum(historicalData, item.LeftIndex, barIndex - 1);
            }

            var rightProfile = new TPOChartItem(new DateTime(originalTime == -1 ? rightItem.TicksLeft : originalTime, DateTimeKind.Utc), item.RightTime, TPOChartSettings, continious ? leftProfile.LetterIndex : 0)
            {
                State = item.State,
                POCRay = item.POCRay
            };
            if (recalculateRightProfile)
            {
                rightProfile.Recalculate(historicalData, barIndex, item.RightIndex, TPOChartSettings.CustomStep, this.TPOChartSettings.ValueAreaPercent,
                    this.TPOChartSettings.Model.SessionsContainer, this.TPOChartSettings.InitialBalanceRange);
            }
            else
            {
                rightProfile.RecalculateMinimum(historicalData, barIndex, item.RightIndex);
            }

            lock (this.syncRoot)
            {
                this.Profiles.Remove(item);
                // Inserting the right part and then the left part at the same index leaves them in
                // left, right order.
                this.Profiles.Insert(index, rightProfile);
                this.Profiles.Insert(index, leftProfile);
            }

            HasMergeModifications = true;
            
            return rightProfile;
        }
        catch (Exception e)
        {
            Core.Instance.Loggers.Log(e, "#TPOChartCacheItem.SplitByTime (PresentationLayer)");
        }

        return null;
    }

    /// <summary>
    /// Returns the profile containing barIndex when it has at least two bars and barIndex is not
    /// its first bar, otherwise null. Example: a profile spanning bars 10 to 20 can be split at bar
    /// 15, but not at bar 10.
    /// </summary>
    public TPOChartItem AllowSplitByBar(int barIndex)
    {
        if (barIndex < 0)
            return null;

        var item = this.Profiles.FirstOrDefault(p => barIndex >= p.LeftIndex && barIndex <= p.RightIndex);

        if (item == null)
            return null;

        if (item.RightIndex - item.LeftIndex < 1)
            return null;

        if (item.LeftIndex == barIndex)
            return null;

        return item;
    }

    #endregion

    #region Settings

    public IList<SettingItem> Settings
    {
        get
        {
            var profileSettings = new List<SettingItem>();
            // The chart's last bar time is its left time plus one aggregation period. Example:
            // last bar at 14:00 with 30-minute bars gives 14:30. A profile ending later than this
            // also stores that time as TPO_CorrectedRightDateTime.
            var maxBarTime = DateTime.MaxValue;
            if (this.historicalData is not null && this.historicalData.Count > 0)
            {
                var item = this.historicalData[0, SeekOriginHistory.End].TimeLeft;
                maxBarTime = item.AddTicks(((HistoryAggregationTime)this.historicalData.Aggregation).Period.Ticks);
            }

            for (int profileIndex = 0; profileIndex < this.Profiles.Count; profileIndex++)
            {
                var profile = this.Profiles[profileIndex];
                var profileSetting = new List<SettingItem>
                {
                    new SettingItemDateTime("StartTime", profile.LeftTime),
                    new SettingItemDateTime("EndTime", profile.RightTime),
                    new SettingItemInteger("State", (int) profile.State),
                    new SettingItemBoolean("TPO_PocRay", profile.POCRay),
                    new SettingItemInteger("TPO_StartLetterSymbol", profile.StartLetterIndex)
                };

                if (profile.RightTime > maxBarTime)
                {
                    profileSetting.Add(new SettingItemDateTime("TPO_CorrectedRightDateTime", maxBarTime));
                }

                profileSettings.Add(new SettingItemGroup("Profile_index", new List<SettingItem>(profileSetting))
                {
                    VisibilityMode = VisibilityMode.ReadOnly
                });
            }

            return new List<SettingItem>
            {
                new SettingItemGroup("Profiles", new List<SettingItem>(profileSettings))
                {
                    VisibilityMode = VisibilityMode.ReadOnly
                }
            };
        }
        // Parses saved profile groups into a pending layout, which the next OnApplyHistoricalData
        // replays. A missing TPO_StartLetterSymbol reads as 0. A missing required entry throws and
        // is only logged. An empty result leaves any earlier pending layout in place.
        set
        {
            try
            {
                List<ProfileInitItem> profileItems = new List<ProfileInitItem>();

                if (value.GetItemByPath("Profiles") is SettingItemGroup settingItemGroup &&
                    settingItemGroup.Value is List<SettingItem> profileList)
                {
                    foreach (var profileItem in profileList)
                    {
                        if (profileItem is SettingItemGroup profileItemGroup &&
                            profileItemGroup.Value is List<SettingItem> options)
                        {
                            profileItems.Add(new ProfileInitItem
                            {
                                LeftDateTime = (DateTime) options.GetItemByPath("StartTime").Value,
                                RightDateTime = (DateTime) options.GetItemByPath("EndTime").Value,
                                CorrectedRightDateTime = options.GetItemByPath("TPO_CorrectedRightDateTime") is SettingItemDateTime x ?
                                    (DateTime) x.Value : null,
                                State = (TPOChartItemState) (int) options.GetItemByPath("State").Value,
                                POCray = (bool) options.GetItemByPath("TPO_PocRay").Value,
                                StartLetterIndex = options.GetItemByPath("TPO_StartLetterSymbol") is not null ?
                                    (int) options.GetItemByPath("TPO_StartLetterSymbol").Value : 0
                            });
                        }
                    }
                }

                if (!profileItems.Any())
                    return;

                this.applyHistoricalDataProfileItems = profileItems;
            }
            catch (Exception e)
            {
                Core.Instance.Loggers.Log(e);
            }
        }
    }

    /// <summary>
    /// Captures the current profiles in the same form the Settings getter writes, including the
    /// corrected right time for profiles that extend past the last bar.
    /// </summary>
    private List<ProfileInitItem> GetHistoryItems()
    {
        var result = new List<ProfileInitItem>();
        var maxBarTime = DateTime.MaxValue;
        if (this.historicalData is not null && this.historicalData.Count > 0)
        {
            var item = this.historicalData[0, SeekOriginHistory.End].TimeLeft;
            maxBarTime = item.AddTicks(((HistoryAggregationTime)this.historicalData.Aggregation).Period.Ticks);
        }

        foreach (var profile in this.Profiles)
        {
            result.Add(new ProfileInitItem
            {
                LeftDateTime = profile.LeftTime,
                RightDateTime = profile.RightTime,
                CorrectedRightDateTime = profile.RightTime > maxBarTime ? maxBarTime : null,
                State = profile.State,
                POCray = profile.POCRay,
                StartLetterIndex = profile.StartLetterIndex
            });
        }

        return result;
    }

    /// <summary>
    /// Replays a saved layout onto freshly built profiles in four steps. It splits at the saved
    /// start and end, merges every profile lying fully inside that range into one, and then splits
    /// again at each saved start time. Monitor locks are reentrant, so the nested locks in Merge
    /// and SplitByBar do not block.
    /// </summary>
    private void ApplyHistoryItems(List<ProfileInitItem> items)
    {
        try
        {
            lock (this.syncRoot)
            {
                if (items == null)
                    return;

                var min = items.Min(a => a.LeftDateTime);
                var max = items.Max(a => a.RightDateTime);

                if (this.historicalData.Count > 0)
                {
                    // A saved span lying wholly before the first bar or after the last bar leaves
                    // the default profiles untouched.
                    if (max < this.historicalData[0, SeekOriginHistory.Begin].TimeLeft ||
                        min > this.historicalData[0, SeekOriginHistory.End].TimeLeft)
                    {
                        return;
                    }
                }

                int leftIndex = (int)Math.Round(this.historicalData.GetIndexByTime(min.Ticks, SeekOriginHistory.Begin));
                if (AllowSplitByBar(leftIndex) != null)
                    this.SplitByBar(leftIndex, -1, true, true, false);

                int rightIndex = (int)Math.Round(this.historicalData.GetIndexByTime(max.Ticks, SeekOriginHistory.Begin));
                if (AllowSplitByBar(rightIndex) != null)
                    this.SplitByBar(rightIndex, -1, true, true, false);

                // When the saved end maps to -1 but lies after the last bar, the range is widened
                // to the bar count so the last profile qualifies for the merge.
                if (rightIndex == -1 && this.historicalData.Count > 0)
                {
                    // item time more than last history item time
                    if (max > this.historicalData[0, SeekOriginHistory.End].TimeLeft)
                        rightIndex = this.historicalData.Count;
                }

                List<TPOChartItem> mergeItems = new List<TPOChartItem>();

                for (int index = 0; index < this.Profiles.Count; index++)
                {
                    if (this.Profiles[index].LeftIndex >= leftIndex &&
                        this.Profiles[index].RightIndex <= rightIndex)
                    {
                        mergeItems.Add(this.Profiles[index]);
                    }
                }

                if(mergeItems.Count == 0)
                    return;

                Merge(mergeItems);

                for (int index = 0; index < items.Count; index++)
                {
                    var leftIndexV = (int)Math.Round(this.historicalData.GetIndexByTime(items[index].LeftDateTime.Ticks, SeekOriginHistory.Begin));
                    // The rounded index can land on the bar just before the saved start; moving
                    // one bar forward makes the split bar the first at or after that time.
                    if(leftIndexV >= 0 && leftIndexV < this.historicalData.Count - 2 && this.historicalData[leftIndexV, SeekOriginHistory.Begin].TimeLeft < items[index].LeftDateTime)
                        leftIndexV++;

                    if (AllowSplitByBar(leftIndexV) != null)
                    {
                        // Only the final split fully recalculates its right part; earlier right
                        // parts get RecalculateMinimum, because a later split in this loop cuts
                        // them again. The returned right part receives the saved state, POC ray
                        // and, when positive, start letter, and a start letter triggers a full
                        // rebuild.
                        var item = this.SplitByBar(leftIndexV, items[index].LeftDateTime.Ticks, true, index == items.Count - 1);
                        if (item != null)
                        {
                            item.State = items[index].State;
                            item.POCRay = items[index].POCray;
                            if (items[index].StartLetterIndex > 0)
                            {
                                item.StartLetterIndex = items[index].StartLetterIndex;
                                RecalculateProfile(item);
                            }
                        }
                    }
                }
            }
        }
        catch (Exception e)
        {
            Core.Instance.Loggers.Log(e);
        }
    }

    #endregion

    /// <summary>
    /// Only sets a flag; its effect comes in the next OnBeforeReload.
    /// </summary>
    public void ClearState()
    {
       this.forceClearState = true;
    }


    /// <summary>
    /// Session Check with profile settings.
    /// <example>For example profile time in settings is day, but session exchenge settings is 30 minute event if session finish idof closing</example>
    /// </summary>
    private bool SessionCanBeAppliedToCurrentProfileSettings
    {
        get
        {
            // True only when settings and a sessions container exist, at least two active sessions
            // are primary, and the build period is below UpDown.
            if (this.TPOChartSettings == null) return false;
            if (this.TPOChartSettings.Model.SessionsContainer is  null) return false;

            if (this.TPOChartSettings.Model.SessionsContainer.ActiveSessions.Count(s => s.IsPrimary) < 2) return false;
            if ((int)this.TPOChartSettings.BuildFromPeriod >= (int)HistoryType.UpDown) return false;

            return true;
        }
    }


    /// <summary>
    /// Builds the profile time frames between the dates: by sessions when they apply, otherwise by the profile period.
    /// </summary>
    private List<Interval<DateTime>> GetTimeFrames(DateTime startDate, DateTime endDate)
    {
        if (SessionCanBeAppliedToCurrentProfileSettings is false)
        { 
               // Produces consecutive intervals of the profile period and multiplier, starting at
               // startDate and generated until endDate is reached, taking sessions, time zone and
               // session resets into account.
               var generator = new ChartIntervalGenerator(startDate, new Period(this.TPOChartSettings.ProfilePeriod, this.TPOChartSettings.ProfileKoeficient),
                   this.TPOChartSettings.Model.SessionsContainer, this.TPOChartSettings.Model.CurrentTimeZone, this.TPOChartSettings.Model.IsResetOnSessionBoundaryEnabled);
               generator.MoveUntil(endDate);
               return generator.Intervals.ToList();
        }
        else
        {
            // With several primary sessions, each session time frame between the dates becomes one
            // profile frame.
            return  this.TPOChartSettings.Model.SessionsContainer.EnumerateSessionTimeFrames(startDate, endDate).ToList();

        }
    }


    #region ProfileInitItem

    // Data from/to settings
    private class ProfileInitItem
    {
        #region Properties

        /// <summary>
        /// Saved left edge of a profile; ApplyHistoryItems splits at it when replaying the layout.
        /// </summary>
        public DateTime LeftDateTime { get; set; }

        public DateTime RightDateTime { get; set; }

        /// <summary>
        /// Set only when the profile ended more than one aggregation period past the last bar;
        /// otherwise null.
        /// </summary>
        public DateTime? CorrectedRightDateTime { get; set; }

        public TPOChartItemState State { get; set; }

        public bool POCray { get; set; }

        /// <summary>
        /// Zero leaves the split profile's default letters in place; a positive value is applied
        /// and forces a recalculation.
        /// </summary>
        public int StartLetterIndex { get; set; }

        #endregion
    }
    #endregion
}
