namespace TradingPlatform.PresentationLayer.Plugins.CustomActions.Table
{
    using TradingPlatform.PresentationLayer.Plugins.Abstractions.CustomActions;
    using TradingPlatform.PresentationLayer.Plugins.CustomActions;

    /// <summary>
    /// Base class for all CustomActions targeted to VisualBacktester <see cref="TableElement"/>.
    /// </summary>
    public abstract class TableCustomAction : CustomAction
    {
        /// <param name="context"><inheritdoc cref="CustomAction(CustomAction)" path="/param"/></param>
        protected TableCustomAction(ICustomActionContext context)
            : base(context)
        {
        }

        /// <param name="origin"><inheritdoc cref="CustomAction(CustomAction)" path="/param"/></param>
        public TableCustomAction(TableCustomAction origin)
            : base(origin)
        {
        }

        /// <summary>
        /// Undoes what Execute applied to the same object; callers should pass the same item so the
        /// effect is reversed exactly.
        /// </summary>
        public abstract void AntiRun(object obj);
    }
}
