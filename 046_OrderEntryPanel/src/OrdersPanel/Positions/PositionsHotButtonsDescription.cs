/*
 * Defines the hot buttons of the positions panel and keeps their enabled state in step with the
 * trading core and the table's selection. The constructor fills a dictionary keyed by button ID;
 * each entry holds a localized label and tooltip, its initial visibility, a confirmation builder
 * from PositionsConfirmation and an action from PositionOperations. Entries that act on the
 * selected rows capture the table in lambdas, so the selection is read when the button is pressed,
 * not when it is built. UpdateHotButtons recomputes every Enabled flag from Core.Instance
 * positions and orders and from the selected rows. Every button starts disabled until that method
 * runs.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using OrdersPanel.Common;
using OrdersPanel.Positions.Extensions;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Renderers.Table;

namespace OrdersPanel.Positions
{
    /// <summary>
    /// Supplies the positions-specific button set to the shared HotButtonsDescription base and
    /// refreshes it on each UpdateHotButtons call.
    /// </summary>
    public class PositionsHotButtonsDescription : HotButtonsDescription
    {
        /// <summary>
        /// Source of the current row selection, used by the selection-based confirmations and
        /// actions and by UpdateHotButtons.
        /// </summary>
        private readonly Table _table;

        /// <summary>
        /// Each key equals the ID of its entry, and UpdateHotButtons indexes by these literal
        /// strings, so renaming a key without changing those lookups throws KeyNotFoundException.
        /// </summary>
        public override Dictionary<string, HotButtonDescription> HotButtons { get; }

        public PositionsHotButtonsDescription(Table table)
        {
            _table = table;

            // Only closeAll, closeNegative, closePositive and closeSelected start visible, and all
            // ten start disabled. Buttons that act on every position pass method groups, while
            // breakeven, closebySymbol, closeSelected and flatten wrap their action in a lambda
            // that captures _table. closebySymbol still builds its confirmation from a method
            // group.
            HotButtons = new Dictionary<string, HotButtonDescription>
            {
                {
                    "breakeven",
                    new HotButtonDescription
                    {
                        ID = "breakeven",
                        Text = loc.key("Breakeven"),
                        ToolTip = loc.key("Modify Stop loss to breakeven"),
                        Visible = false,
                        Enabled = false,
                        BuildConfirmation = () => PositionsConfirmation.GetBreakEvenConfirmation(_table),
                        Action = () => PositionOperations.BreakEvenSelected(_table),
                    }
                },
                {
                    "closeAll",
                    new HotButtonDescription
                    {
                        ID = "closeAll",
                        Text = loc.key("Close all"),
                        ToolTip = loc.key("Close all positions"),
                        Visible = true,
                        Enabled = false,
                        BuildConfirmation = PositionsConfirmation.GetCloseAllConfirmation,
                        Action = PositionOperations.CloseAllPositions,
                    }
                },
                {
                    "flattenAll",
                    new HotButtonDescription
                    {
                        ID = "flattenAll",
                        Text = loc.key("Flatten all"),
                        ToolTip = loc.key("Close all positions and cancel all orders"),
                        Visible = false,
                        Enabled = false,
                        BuildConfirmation = PositionsConfirmation.GetFlattenConfirmation,
                        Action = PositionOperations.Flatten,
                    }
                },
                {
                    "closeNegative",
                    new HotButtonDescription
                    {
                        ID = "closeNegative",
                        Text = loc.key("Close negative"),
                        ToolTip = loc.key("Close positions with negative Net P/L"),
                        Visible = true,
                        Enabled = false,
                        BuildConfirmation = PositionsConfirmation.GetCloseNegativeConfirmation,
                        Action = PositionOperations.CloseNegative,
                    }
                },
                {
                    "closePositive",
                    new HotButtonDescription
                    {
                        ID = "closePositive",
                        Text = loc.key("Close positive"),
                        ToolTip = loc.key("Close positions with positive Net P/L"),
                        Visible = true,
                        Enabled = false,
                        BuildConfirmation = PositionsConfirmation.GetClosePositioveConfirmation,
                        Action = PositionOperations.ClosePositive,
                    }
                },
                {
                    "closelong",
                    new HotButtonDescription
                    {
                        ID = "closelong",
                        Text = loc.key("Close long"),
                        ToolTip = loc.key("Close positions with Side=long"),
                        Visible = false,
                        Enabled = false,
                        BuildConfirmation = PositionsConfirmation.GetCloseLongConfirmation,
                        Action = PositionOperations.CloseLong,
                    }
                },
                {
                    "closeShort",
                    new HotButtonDescription
                    {
                        ID = "closeShort",
                        Text = loc.key("Close short"),
                        ToolTip = loc.key("Close positions with Side=short"),
                        Visible = false,
                        Enabled = false,
                        BuildConfirmation = PositionsConfirmation.GetCloseShortConfirmation,
                        Action = PositionOperations.CloseShort,
                    }
                },
                {
                    "closebySymbol",
                    new HotButtonDescription
                    {
                        ID = "closebySymbol",
                        Text = loc.key("Close"),
                        ToolTip = loc.key("Close all positions by selected (symbol + account)"),
                        Visible = false,
                        Enabled = false,
                        BuildConfirmation = PositionsConfirmation.GetCloseBySymbolConfirmation,
                        Action = () => PositionOperations.CloseBySelectedPositionSymbol(_table),
                    }
                },
                {
                    "closeSelected",
                    new HotButtonDescription
                    {
                        ID = "closeSelected",
                        Text = loc.key("Close selected"),
                        ToolTip = loc.key("Close selected positions"),
                        Visible = true,
                        Enabled = false,
                        BuildConfirmation = () => PositionsConfirmation.GetCloseSelectedConfirmation(_table),
                        Action = () => PositionOperations.ClosePositions(_table.GetSelectedPositions()),
                    }
                },
                {
                    "flatten",
                    new HotButtonDescription
                    {
                        ID = "flatten",
                        Text = loc.key("Flatten"),
                        ToolTip = loc.key("Close all positions and cancel all orders by selected (symbol + account)"),
                        Visible = false,
                        Enabled = false,
                        BuildConfirmation = PositionsConfirmation.GetFlattenBySymbolAndAccountConfirmation,
                        Action = () => PositionOperations.Flatten(_table),
                    }
                }
            };
        }

        /// <summary>
        /// Sets each button's Enabled flag and the Info text of the two symbol-based buttons from
        /// the current core state and table selection.
        /// </summary>
        public override void UpdateHotButtons()
        {
            // Runs first, so the assignments below come after whatever the base step does.
            base.UpdateHotButtons();

            // When trading is not allowed, every button is disabled and the position and order
            // checks are skipped.
            if (Core.Instance.TradingStatus != TradingStatus.Allowed)
            {
                SetButtonsEnability(false);

                return;
            }

            // corePositions covers every position known to the core, while the next line holds
            // only the rows selected in this table.
            var corePositions = Core.Instance.Positions;
            var allPositions = _table.GetSelectedPositions();
            // A null NetPnL or GrossPnL makes its comparison false, so the other value decides. A
            // position with NetPnL -5 and GrossPnL +3 counts as both negative and positive,
            // enabling both buttons.
            var hasNegativePosition = corePositions.Any(p => p.NetPnL?.Value < 0 || p.GrossPnL?.Value < 0);
            var hasPositivePosition = corePositions.Any(p => p.NetPnL?.Value > 0 || p.GrossPnL?.Value > 0);
            // Long and short are read from Side.Buy and Side.Sell.
            var hasLongPosition = corePositions.Any(p => p.Side == Side.Buy);
            var hasShortPosition = corePositions.Any(p => p.Side == Side.Sell);
            var hasPositions = corePositions.Any();
            // True when any position or any order exists, so flattenAll is enabled even when there
            // are orders but no positions.
            var hasOrders = corePositions.Any() || Core.Instance.Orders.Any();

            // These three flags share one condition: at least one row is selected. They drive
            // flatten, closebySymbol and closeSelected.
            var isSelectedPositions = allPositions.Count > 0;
            var isDoubleSelectedPositions = allPositions.Count > 0;
            var isDoublePositions = allPositions.Count > 0;
            // Whether breakeven applies is decided by PositionOperations from the table's
            // selection.
            var isBreakeven = PositionOperations.IsAllowedBreakeven(_table);

            // With several rows selected, only the first selected position's symbol name is
            // written to Info.
            if (allPositions.Count > 0)
            {
                var position = allPositions.First();
                if (isDoubleSelectedPositions)
                    HotButtons["closebySymbol"].Info = position.Symbol.Name;
                if (isSelectedPositions)
                    HotButtons["flatten"].Info = position.Symbol.Name;
            }

            // Global buttons follow core state, while flatten, closebySymbol and closeSelected
            // follow the table selection.
            HotButtons["closeAll"].Enabled = hasPositions;
            HotButtons["flattenAll"].Enabled = hasOrders;
            HotButtons["closeNegative"].Enabled = hasNegativePosition;
            HotButtons["closePositive"].Enabled = hasPositivePosition;
            HotButtons["closelong"].Enabled = hasLongPosition;
            HotButtons["closeShort"].Enabled = hasShortPosition;
            HotButtons["flatten"].Enabled = isSelectedPositions;
            HotButtons["closebySymbol"].Enabled = isDoubleSelectedPositions;
            HotButtons["closeSelected"].Enabled = isDoublePositions;
            HotButtons["breakeven"].Enabled = isBreakeven;
        }

        /// <summary>
        /// Writes the same Enabled value to every entry in HotButtons. It is called here only with
        /// false, when trading is not allowed.
        /// </summary>
        private void SetButtonsEnability(bool enabled)
        {
            foreach (var buttonDescription in HotButtons)
                buttonDescription.Value.Enabled = enabled;
        }
    }
}
