/*
 * Holds one numbered depth alert's on/off switch, sound file, inclusive value range and optional
 * session filter. The Settings getter turns this state into setting items, and the setter reads
 * the same items back into the properties. Every item name ends with Id, so the setter only picks
 * up items built for the same Id. CanInvoke then tests an incoming value and time against the
 * stored state.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils.Sounds;
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.DomSurface;

/// <summary>
/// Represents a configurable alert filter for a specific market depth signal level.
/// </summary>
public partial class DomSurfaceMarketDepthAlert : ICustomizable
{
    /// <summary>
    /// Added to the end of every setting name, so the getter's and setter's keys match only for the
    /// same Id.
    /// </summary>
    public readonly int Id;

    public DomSurfaceMarketDepthAlert(int id)
    {
        Id = id;
        // By default the range is 0 to 10,000, so a value of 10,001 is rejected until Max is
        // raised.
        MaxFilterValue = 10_000;
        MinFilterValue = 0;
        SoundPath = DefaultSoundPath;
    }

    public IList<SettingItem> Settings
    {
        get
        {
            var list = new List<SettingItem>()
            {
                new SettingItemBooleanSwitcher($"{nameof(Enable)}{Id}", Enable, 0) { Text = loc._($"{nameof(Enable)}{Id}", localizationGroup: Group), ValueChangingBehavior = SettingItemValueChangingBehavior.RequireApplyingForExecution }
            };

            // The items below that use this relation are shown only while the Enable switch with
            // this Id is true.
            var eventSignalsEnabled = new SettingItemRelationVisibility($"{nameof(Enable)}{Id}", true);

            list.Add(new SettingItemFile($"{nameof(SoundPath)}{Id}", SoundPath, filter: FilesHelper.DEFAULT_SOUND_EXTENSION_FILTER, sortIndex: 0) { Text = loc._("Sound path:", localizationGroup: Group), DefaultFolder = FilesHelper.SoundsFolder, Relation = eventSignalsEnabled });
            list.Add(new SettingItemDouble($"{nameof(MaxFilterValue)}{Id}", MaxFilterValue, 0) { Text = loc._("Max filter value:", localizationGroup: Group), Minimum = 0, Maximum = 1_000_000_000_000, Increment = 1e-10, DecimalPlaces = 10, ValueChangingBehavior = SettingItemValueChangingBehavior.RequireApplyingForExecution, Relation = eventSignalsEnabled });
            list.Add(new SettingItemDouble($"{nameof(MinFilterValue)}{Id}", MinFilterValue, 0) { Text = loc._("Min filter value:", localizationGroup: Group), Minimum = 0, Maximum = 1_000_000_000_000, Increment = 1e-10, DecimalPlaces = 10, ValueChangingBehavior = SettingItemValueChangingBehavior.RequireApplyingForExecution, Relation = eventSignalsEnabled });

            var noSessionSelectItem = new SelectItem("No session", null);
            var sessionSelectItems = new List<SelectItem>() { noSessionSelectItem };
            sessionSelectItems.AddRange(Core.Instance.CustomSessions.Select(s => new SelectItem(s.Name, s.Id)));
            // Compares by reference through object casts. With no session set, the null Id matches
            // the null value of "No session". With an unknown Id, nothing matches and the first
            // item, which is also "No session", is chosen.
            var sessionIndicatorSelect = sessionSelectItems.FirstOrDefault(x => (object)x.Value == (object)SessionsContainer?.Id) ?? sessionSelectItems.First();
            list.Add(new SettingItemSelectorLocalized($"{nameof(SessionsContainer)}{Id}", sessionIndicatorSelect, sessionSelectItems, 0) { Text = loc._("Filter Session:", localizationGroup: Group), ValueChangingBehavior = SettingItemValueChangingBehavior.RequireApplyingForExecution, Relation = eventSignalsEnabled });

            return list;
        }
        set
        {
            // Each key is optional, and any missing key leaves the current value as it is.
            var settings = new SettingsHolder(value);

            if (settings.TryGetValue($"{nameof(Enable)}{Id}", out var item))
            {
                Enable = (bool)item.Value;
            }

            if (settings.TryGetValue($"{nameof(SoundPath)}{Id}", out item))
            {
                SoundPath = (string)item.Value;
            }

            if (settings.TryGetValue($"{nameof(MaxFilterValue)}{Id}", out item))
            {
                MaxFilterValue = (double)item.Value;
            }

            if (settings.TryGetValue($"{nameof(MinFilterValue)}{Id}", out item))
            {
                MinFilterValue = (double)item.Value;
            }

            if (settings.TryGetValue($"{nameof(SessionsContainer)}{Id}", out item))
            {
                if (item?.Value is SelectItem sessionSelectItem)
                {
                    // The session is looked up by the selected item's value as a string. The "as"
                    // cast gives null when the result is not a CustomSessionsContainer, and that
                    // turns session filtering off.
                    SessionsContainer = Core.Instance.CustomSessions[sessionSelectItem.Value?.ToString()] as CustomSessionsContainer;
                }
            }
        }
    }

    /// <summary>
    /// Both bounds are inclusive. With Min 0 and Max 10,000, a value of 10,000 passes and 10,000.5
    /// fails. If Min is above Max, no value passes. Without a session, any time is accepted.
    /// </summary>
    public bool CanInvoke(double value, DateTime dateTime)
    {
        if (!Enable)
        {
            return false;
        }

        return value <= MaxFilterValue && value >= MinFilterValue && (SessionsContainer is null || SessionsContainer.ContainsDate(dateTime));
    }

    private bool Enable { get; set; } = false;

    /// <summary>
    /// Worked out again on each access from the sounds folder and the default alert sound name.
    /// </summary>
    private string DefaultSoundPath => Path.Combine(FilesHelper.SoundsFolder, Sound.Defaults[Sound.DefaultAlert]);

    private CustomSessionsContainer? SessionsContainer { get; set; }

    public double MaxFilterValue { get; private set; }

    public double MinFilterValue { get; private set; }

    public string SoundPath { get; private set; }
}
