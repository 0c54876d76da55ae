// Chart trading overlay: the members the trading-tools renderer reads on its order and
// SL/TP views under other names than the repository's classes give them.
using TradingPlatform.BusinessLayer;

namespace 넎
{
    partial class OrderTradingToolView
    {
        /// <summary>The working order the tool shows (the renderer's name for <c>order</c>).</summary>
        public IOrder Order => order;

        /// <summary>Lays the tool out again after the renderer moved the tools: its cached point is taken from the
        /// order again (price and update time) and a drag that isn't running is dropped.</summary>
        public void ShiftAllTools() => Updated();
    }
}

namespace OrderTools
{
    partial class SlTpTradingTool
    {
        /// <summary>The pending order the bracket belongs to (null for a position's SL/TP order).</summary>
        public IOrder Order => ParentOrder;

        /// <summary>The SL/TP order of a position (null for a pending order's bracket).</summary>
        public IOrder BracketOrder => TradingOrder;

        /// <summary>The position the SL/TP order protects.</summary>
        public Position Position => ParentPosition;

        public bool IsStopLoss => isSl;
    }
}

namespace OrderTools
{
    partial class SlTpTradingTool
    {
        /// <summary>The tool's selection state under the name this generation of the tool reads it (the base's
        /// <c>selection</c>, an order-tool selection for every trading view).</summary>
        private OrderToolSelection toolSelection => (OrderToolSelection)selection;

        /// <summary>The drag state this generation reads: where the press was (<c>OrderY</c>, the movement's last y) and
        /// whether a drag is running (<c>BeforeAccountData</c>: the tool's own move, which an order update from the
        /// account must not cancel; the order tool OrderTradingToolView tests the same <c>movement.IsMoving</c> there).</summary>
        private DrawStateView drawState => new DrawStateView(movement);

        private readonly struct DrawStateView
        {
            private readonly TradingPlatform.PresentationLayer.Renderers.Chart.Movement movement;

            public DrawStateView(TradingPlatform.PresentationLayer.Renderers.Chart.Movement movement) => this.movement = movement;

            public int OrderY => movement.PrevY;

            public bool BeforeAccountData => movement.IsMoving;
        }
    }
}
