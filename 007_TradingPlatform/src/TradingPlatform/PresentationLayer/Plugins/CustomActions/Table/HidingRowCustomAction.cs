/*
 * Shows a table row on Execute and hides it on AntiRun by setting the item's Visible flag. When
 * the action's context is a table context with FilterAlert set, FilterVisibility changes along
 * with Visible, so filtering follows the same state. Inputs that are not a TableItem are left
 * alone.
 */
namespace TradingPlatform.PresentationLayer.Plugins.CustomActions.Table
{
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.PresentationLayer.Plugins.Abstractions.CustomActions;
    using TradingPlatform.PresentationLayer.Plugins.CustomActions;
    using TradingPlatform.PresentationLayer.Renderers.Table;

    /// <summary>
    /// CustomAction for hiding VisualBacktester <see cref="TableItem"/>.
    /// </summary>
    public class HidingRowCustomAction : TableCustomAction
    {
        /// <summary>
        /// Handling method 
        /// </summary>
        /// <param name="item">Current item</param>
        /// <param name="visible">Visibility</param>
        public delegate void ShowActionHandlerHandler(TableItem item, bool visible);

        /// <param name="context"><inheritdoc cref="CustomAction(CustomAction)" path="/param"/></param>
        public HidingRowCustomAction(ICustomActionContext context)
            : base(context)
        {
        }

        public static event ShowActionHandlerHandler ItemHiding;

        /// <inheritdoc cref="CustomAction.Type"/>
        public override CustomActionType Type => CustomActionType.HidingRow;

        /// <inheritdoc cref="CustomAction.Execute"/>
        public override void Execute(object obj)
        {
            if (obj is TableItem tableItem)
            {
                // Execute makes the row visible, and AntiRun below does the exact inverse.
                tableItem.Visible = true;

                // FilterVisibility is touched only when the context supports it and FilterAlert is
                // on; otherwise it keeps whatever value it had.
                if (Context is ITableCustomActionContext context && context.FilterAlert)
                {
                    tableItem.FilterVisibility = true;
                }
            }
        }

        /// <inheritdoc cref="TableCustomAction.AntiRun"/>
        public override void AntiRun(object obj)
        {
            if (obj is TableItem renderItem)
            {
                // Mirrors Execute: Visible is set to false, and so is FilterVisibility under the
                // same context condition.
                renderItem.Visible = false;

                if (Context is ITableCustomActionContext context && context.FilterAlert)
                {
                    renderItem.FilterVisibility = false;
                }
            }
        }

        /// <inheritdoc cref="CustomAction(CustomAction)" />
        private HidingRowCustomAction(HidingRowCustomAction origin)
            : base(origin)
        {
        }

        /// <inheritdoc cref="object.Clone"/>
        public override object Clone() => new HidingRowCustomAction(this);
    }
}
