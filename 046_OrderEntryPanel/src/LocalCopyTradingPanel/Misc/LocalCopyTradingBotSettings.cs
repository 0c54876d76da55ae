/*
 * Holds the options of one copy-trading bot and hands them to the platform settings interface as a
 * list of setting items, then reads them back from an edited or stored list. The getter builds new
 * items from the current property values, and the setter looks values up by name and overwrites
 * only the properties it finds. Visibility relations show the post-synchronization item only for
 * request copying, and show the include-positions and force-execute items only for portfolio
 * copying. Both relations are keyed on the setting named by ALGORITHM_TYPE, which the getter does
 * not emit itself.
 */
using System.Collections.Generic;
using System.Xml.Serialization;
using LocalCopyTradingPanel.BusinessLayer;
using LocalCopyTradingPanel.Models;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace LocalCopyTradingPanel.Misc;

public class LocalCopyTradingBotSettings: ICustomizable
{
    /// <summary>
    /// Public so other code can name the algorithm-type setting that both visibility relations
    /// below compare against.
    /// </summary>
    public const string ALGORITHM_TYPE = "algorithmType";

    private const string PostSynchronizationSettingName = "postSynchronization";
    /// <summary>
    /// Only the setter reads this name and the next one, as a separate bool and int; the getter
    /// never emits items under either name.
    /// </summary>
    private const string PostSynchronizationEnabledSettingName = "postSynchronizationEnabled";
    private const string SynchronizationDelaySettingName = "synchronizationDelay";
    private const string includeExistingPositionsSettingName = "includeExistingPositions";
    private const string ForceExecutingSettingName = "forceExecuting";
    private const string debugLogsEnabledSettingName = "debugLogsEnabled";

    /// <summary>
    /// The item stays visible only while the ALGORITHM_TYPE setting holds the integer value of
    /// RequestCopying; the next relation does the same for PortfolioCopying.
    /// </summary>
    private static readonly SettingItemRelation requestsCopyingRelation = new SettingItemRelationVisibility(ALGORITHM_TYPE, (int)CopyTradingAlgorithmType.RequestCopying);
    private static readonly SettingItemRelation portfolioCopyingRelation = new SettingItemRelationVisibility(ALGORITHM_TYPE, (int)CopyTradingAlgorithmType.PortfolioCopying);

    public bool PostSynchronizationEnabled { get; private set; }

    public int PostSynchronizationDelayMs { get; private set; }

    public bool IncludeExistingPositionsEnabled { get; private set; }

    public bool ForceExecutingEnabled { get; private set; }

    public int ForceExecutingDelayMs { get; private set; }

    public bool DebugLogsEnabled { get; private set; }

    /// <summary>
    /// Defaults for a new bot: every toggle is on and both delays are 3000 ms, which lies inside
    /// both delay ranges declared in Settings.
    /// </summary>
    public LocalCopyTradingBotSettings()
    {
        IncludeExistingPositionsEnabled = true;
        PostSynchronizationEnabled = true;
        PostSynchronizationDelayMs = 3000;
        ForceExecutingEnabled = true;
        ForceExecutingDelayMs = 3000;
        DebugLogsEnabled = true;
    }

    public IList<SettingItem> Settings
    {
        get
        {
            // A new list is built on every read, so editing an item changes nothing here until the
            // list is passed back through the setter. Each integer item uses the enability
            // toggler, so one item carries both an on/off flag and a delay.
            List<SettingItem> items =
            [
                new SettingItemInteger(PostSynchronizationSettingName, PostSynchronizationDelayMs)
                {
                    Text = loc._("Post-synchronization"),
                    SortIndex = 10,
                    Minimum = 500,
                    Maximum = 60000,
                    Dimension = loc._("ms"),
                    UseEnabilityToggler = true,
                    Enabled = PostSynchronizationEnabled,
                    Relation = requestsCopyingRelation
                },
                new SettingItemBoolean(includeExistingPositionsSettingName, IncludeExistingPositionsEnabled)
                {
                    Text = loc._("Include existing positions"),
                    Relation = portfolioCopyingRelation,
                },
                new SettingItemInteger(ForceExecutingSettingName, ForceExecutingDelayMs)
                {
                    Text = loc._("Execute unfulfilled orders"),
                    SortIndex = 10,
                    Minimum = 1000,
                    Maximum = 60000,
                    Dimension = loc._("ms"),
                    UseEnabilityToggler = true,
                    Enabled = ForceExecutingEnabled,
                    Relation = portfolioCopyingRelation
                },
                new SettingItemBoolean(debugLogsEnabledSettingName, DebugLogsEnabled)
                {
                    Text = loc._("Debug logs"),
                    SortIndex = 20,
                },
            ];

            return items;
        }

        set
        {
            // The separate bool and int names are read first and the combined item after it, so
            // when a list holds both forms the combined item's flag and delay win.
            if (value.TryGetValue(PostSynchronizationEnabledSettingName, out bool postSynchronizationEnabled))
            {
                PostSynchronizationEnabled = postSynchronizationEnabled;
            }

            if (value.TryGetValue(SynchronizationDelaySettingName, out int synchronizationDelay))
            {
                PostSynchronizationDelayMs = synchronizationDelay;
            }

            if (value.TryGetItemByName(PostSynchronizationSettingName, out var postSynchronization))
            {
                PostSynchronizationEnabled = postSynchronization.Enabled;
                // The toggler state becomes the enabled flag, and the item's integer value becomes
                // the delay.
                PostSynchronizationDelayMs = postSynchronization.GetValue<int>();
            }

            if (value.TryGetItemByName(ForceExecutingSettingName, out var forceExecuting))
            {
                ForceExecutingEnabled = forceExecuting.Enabled;
                ForceExecutingDelayMs = forceExecuting.GetValue<int>();
            }

            // GetValueOrDefault keeps the current value when the name is missing. For example, a
            // list that holds only the debug item leaves IncludeExistingPositionsEnabled at its
            // previous value, true by default.
            IncludeExistingPositionsEnabled = value.GetValueOrDefault(IncludeExistingPositionsEnabled, includeExistingPositionsSettingName);
            DebugLogsEnabled = value.GetValueOrDefault(DebugLogsEnabled, debugLogsEnabledSettingName);
        }
    }
}
