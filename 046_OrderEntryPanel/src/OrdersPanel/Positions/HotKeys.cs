/*
 * Defines the hotkeys that act on a positions panel, plus static checks for the "Allow reverse
 * position" rule. Each hotkey's constructor registers a HotkeyInformation made from a key, a
 * modifier, a localized title and the class's ID. Each Action first checks that the sender is a
 * PositionsPanel and otherwise does nothing. It then hands off to PositionOperations, passing the
 * panel's selected positions, its Table, or nothing, or, for modify, opens a plugin screen.
 * IsAllowed asks RulesManager about each relevant connection and returns true only when every
 * answer is OK.
 */
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Hotkeys;

namespace OrdersPanel.Positions
{
    public class CloseSelectedPositionsHotkey : Hotkey
    {
        /// <summary>
        /// Every hotkey in this file passes its own ID to HotkeyInformation, and all of the IDs are
        /// distinct.
        /// </summary>
        private const string ID = "CLOSE_SELECTED_POSITIONS_HOTKEY";

        public CloseSelectedPositionsHotkey()
            : base(
                new HotkeyInformation(NativeKey.D1, NativeModifierKeys.Shift, loc._("Close selected positions"), ID))
        {
        }

        public override void Action(object sender)
        {
            // Any other sender, including null, fails the pattern match, so the hotkey is a no-op.
            if (!(sender is PositionsPanel panel))
                return;

            var positions = panel.SelectedPositions;

            // Only a null selection stops here; an empty list is still passed to ClosePositions.
            if (positions == null)
                return;

            PositionOperations.ClosePositions(positions);
        }
    }

    public class CloseAllPositionsHotkey : Hotkey
    {
        private const string ID = "CLOSE_ALL_POSITIONS_HOTKEY";

        public CloseAllPositionsHotkey()
            : base(
                new HotkeyInformation(NativeKey.D2, NativeModifierKeys.Shift, loc._("Close all positions"), ID))
        {
        }

        public override void Action(object sender)
        {
            // The cast result isn't needed, because this acts on all positions rather than on the
            // panel's selection.
            if (!(sender is PositionsPanel))
                return;

            PositionOperations.CloseAllPositions();
        }
    }

    public class ModifyPositionsHotkey : Hotkey
    {
        private const string ID = "MODIFY_POSITION_HOTKEY";

        public ModifyPositionsHotkey()
            : base(new HotkeyInformation(NativeKey.D3, NativeModifierKeys.Shift, loc._("Modify position"), ID))
        {
        }

        public override void Action(object sender)
        {
            if (!(sender is PositionsPanel panel))
                return;

            // Only the first selected position is modified, even when several are selected.
            var position = panel.SelectedPositions.FirstOrDefault();

            // An empty selection makes FirstOrDefault return null, so no screen is opened.
            if (position == null)
                return;

            // Opens the plugin named ModifyPositionScreen with the position as its PARAMETER
            // value; the marker embeds the position Id, so Id 42 gives "modifyPosition 42".
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
            {
                Name = "ModifyPositionScreen",
                Parameters = new PluginParameters("PARAMETER", position),
                Marker = $"modifyPosition {position.Id}"
            });
        }
    }

    public class BreakEvenPositionsHotkey : Hotkey
    {
        private const string ID = "BREAK_EVEN_POSITIONS_HOTKEY";

        /// <summary>
        /// Registered with NativeKey.None and no modifier, so this hotkey has no default key
        /// combination, like the others after it.
        /// </summary>
        public BreakEvenPositionsHotkey()
            : base(
                new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc._("Breakeven"), ID))
        {
        }

        public override void Action(object sender)
        {
            if (!(sender is PositionsPanel panel))
                return;

            // Works from the panel's Table rather than from SelectedPositions.
            PositionOperations.BreakEvenSelected(panel.Table);
        }
    }

    public class FlattenAllHotkey : Hotkey
    {
        private const string ID = "FLATTEN_ALL_HOTKEY";

        public FlattenAllHotkey()
            : base(
                new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc._("Flatten all"), ID))
        {
        }

        public override void Action(object sender)
        {
            if (!(sender is PositionsPanel))
                return;

            // Calls the parameterless Flatten, unlike FlattenHotkey, which passes the panel's
            // Table.
            PositionOperations.Flatten();
        }
    }

    /// <summary>
    /// The negative, positive, long and short hotkeys differ only in ID, title and which
    /// parameterless PositionOperations method they call; none of them uses the panel beyond the
    /// type check.
    /// </summary>
    public class CloseNegativePositionsHotkey : Hotkey
    {
        private const string ID = "CLOSE_NEGATIVE_POSITIONS_HOTKEY";

        public CloseNegativePositionsHotkey()
            : base(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc._("Close negative"), ID))
        {
        }

        public override void Action(object sender)
        {
            if (!(sender is PositionsPanel))
                return;

            PositionOperations.CloseNegative();
        }
    }

    public class ClosePositivePositionsHotkey : Hotkey
    {
        private const string ID = "CLOSE_POSITIVE_POSITIONS_HOTKEY";

        public ClosePositivePositionsHotkey()
            : base(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc._("Close positive"), ID))
        {
        }

        public override void Action(object sender)
        {
            if (!(sender is PositionsPanel))
                return;

            PositionOperations.ClosePositive();
        }
    }

    public class CloseLongPositionsHotkey : Hotkey
    {
        private const string ID = "CLOSE_LONG_POSITIONS_HOTKEY";

        public CloseLongPositionsHotkey()
            : base(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc._("Close long"), ID))
        {
        }

        public override void Action(object sender)
        {
            if (!(sender is PositionsPanel))
                return;

            PositionOperations.CloseLong();
        }
    }

    public class CloseShortPositionsHotkey : Hotkey
    {
        private const string ID = "CLOSE_SHORT_POSITIONS_HOTKEY";

        public CloseShortPositionsHotkey()
            : base(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc._("Close short"), ID))
        {
        }

        public override void Action(object sender)
        {
            if (!(sender is PositionsPanel))
                return;

            PositionOperations.CloseShort();
        }
    }

    public class CloseSymbolPositionsHotkey : Hotkey
    {
        private const string ID = "CLOSE_POSITIONS_HOTKEY";

        public CloseSymbolPositionsHotkey()
            : base(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc._("Close"), ID))
        {
        }

        public override void Action(object sender)
        {
            if (!(sender is PositionsPanel panel))
                return;

            // Passes the Table so that PositionOperations can close by the symbol of the selected
            // position.
            PositionOperations.CloseBySelectedPositionSymbol(panel.Table);
        }
    }

    public class FlattenHotkey : Hotkey
    {
        private const string ID = "FLATTEN_HOTKEY";

        public FlattenHotkey()
            : base(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc._("Flatten"), ID))
        {
        }

        public override void Action(object sender)
        {
            if (!(sender is PositionsPanel panel))
                return;

            PositionOperations.Flatten(panel.Table);
        }
    }

    static class IsAllowed
    {
        public static bool ReverseAll()
        {
            // True when no position's connection fails the rule; with positions on connections A
            // and B where B isn't OK, Any is true and the result is false. No positions at all
            // gives true.
            return !Core.Instance.Positions
                .Any(c => Core.Instance.RulesManager.IsAllowed("Allow reverse position", c.ConnectionId).Status != TradingOperationStatus.OK);
        }

        public static bool ReverseBySymbol(Symbol symbol)
        {
            // Checks only the symbol's own connection and doesn't look at any positions.
            return Core.Instance.RulesManager.IsAllowed("Allow reverse position", symbol.ConnectionId).Status ==
                   TradingOperationStatus.OK;
        }

        public static bool RevereseSelected(List<Position> positions)
        {
            // An empty list gives true; the list must not be null, because Any is called on it
            // directly.
            return !positions.Any(p => Core.Instance.RulesManager.IsAllowed("Allow reverse position", p.ConnectionId).Status != TradingOperationStatus.OK);
        }

        public static bool ReverseAllForAccount(Account account)
        {
            // Positions of other accounts are filtered out with ==, so an account without
            // positions gives true.
            return !Core.Instance.Positions
            .Where(p => p.Account == account) 
            .Any(p => Core.Instance.RulesManager.IsAllowed("Allow reverse position", p.ConnectionId).Status != TradingOperationStatus.OK);
        }
    }
}
