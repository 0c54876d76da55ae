// Chart trading overlay: the position view is the repository's Mobile/…/TradingTools/Position.cs
// (its class renamed PositionTradingToolView, the renderer's name for it; a global alias reaches it from the renderer's
// namespace; the written view deleted). Its absent base ChartTradingTool is the
// built order tool 넎.OrderTradingToolView under the names this generation of the tool calls; its StyleSettings is the P&L plate style
// and its TradingObjectController the repository's PositionTradingControl. The four Mobile.Chart namespaces it imports
// hold nothing else it uses.
global using PositionTradingToolView = TradingPlatform.PresentationLayer.Mobile.Chart.Tools.Model.Chart.TradingTools.PositionTradingToolView;
global using StyleSettings = ChartTradingToolsStyles.PnlPlateStyle;
global using TradingObjectController = TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.Chart.Tools.View.TradingTools.Positions.PositionTradingControl;
using System;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using TradingPlatform.PresentationLayer.Renderers.LadderView;

namespace TradingPlatform.PresentationLayer.Mobile.Chart.Foundations { }
namespace TradingPlatform.PresentationLayer.Mobile.Chart.Renderers { }
namespace TradingPlatform.PresentationLayer.Mobile.Chart.Renderers.Chart.Commands.Trading { }
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public sealed partial class ChartTradingToolsRenderer
    {
        /// <summary>The chart panel the renderer places orders for (its current order parameters, visual trading).</summary>
        internal IGetOrderParameters ChartControl => chartPanelContext;
    }
}

namespace TradingPlatform.PresentationLayer.Mobile.Chart.Tools.Model.Chart.TradingTools
{
    partial class PositionTradingToolView
    {
        /// <summary>The position the view shows (the renderer's name for <c>position</c>).</summary>
        public BusinessLayer.Position Position => position;
    }
}

namespace TradingPlatform.PresentationLayer.Mobile.Chart.Renderers.Chart
{
    internal abstract class ChartTradingTool : 넎.OrderTradingToolView
    {
        private bool pressed;

        protected ChartTradingTool(ITradingObject item, IGetOrderParameters getOrderParameters, ChartTradingToolsRenderer renderer, TradingToolBaseStyle style, BracketsTradingToolStyle bracketsToolStyle)
            : base(item, getOrderParameters, renderer, style, bracketsToolStyle) { }

        /// <summary>The press's part of the tool and the drag's y (the base's selection and moving state).</summary>
        protected OrderToolSelection orderToolSelection => (OrderToolSelection)selection;

        protected ToolSelectionType mouseOnTool
        {
            get => mouseDownSelection;
            set => mouseDownSelection = value;
        }

        protected MouseState mouseState => new MouseState(pressed, movingState.InitialPriceCoord);

        protected readonly struct MouseState
        {
            public MouseState(bool isDown, int downY)
            {
                IsDown = isDown;
                DownY = downY;
            }

            public bool IsDown { get; }

            public int DownY { get; }
        }

        /// <summary>A stop-loss or take-profit level waits for its confirmation (the base's changed-level flags, which the
        /// reset after the answer clears).</summary>
        protected bool actionWithSLConfirmation
        {
            get => slPriceChanged;
            set => slPriceChanged = value;
        }

        protected bool actionWithTPConfirmation
        {
            get => tpPriceChanged;
            set => tpPriceChanged = value;
        }

        /// <summary>The visual-trading handler (the chart panel) and the order its action button acts on.</summary>
        protected IGetOrderParameters visualTradingHandler => orderParametersProvider;

        protected IOrder actionWithSLType => order;

        /// <summary>After the core took the request; after a refusal or a "no" the levels go back.</summary>
        protected void reset_() => ResetModification();

        protected void cancel_() => CancelModification();

        protected void ResetState() => ResetLinkedTools();

        protected void PositionController_OnClose(object sender, EventArgs e) => OnCloseRequested(sender, e);

        public override bool ProcessActivate(int x, int y, Rectangle screenRect)
        {
            pressed = base.ProcessActivate(x, y, screenRect);
            return pressed;
        }

        protected override void ResetMouse()
        {
            pressed = false;
            base.ResetMouse();
        }

        // the plate's close glyph (trading not locked)
        protected override void CancelOrder() => CloseActionConfirmed();

        protected virtual void CloseActionConfirmed() => base.CancelOrder();

        public override void ProcessClick()
        {
            if (orderToolSelection.MouseDownHover == ToolSelectionType.Action && orderToolSelection.CurrentHover == ToolSelectionType.Action)
            {
                ActionModifyConfirmed();
                ResetMouse();
            }
            else
                base.ProcessClick();
        }

        protected virtual void ActionModifyConfirmed() => base.ProcessClick();

        public override SolidBrush GetPriceScaleMarkerBrush() => PriceScaleMarkerBrush();

        public override SolidBrush GetPriceScaleMarkerFontBrush() => PriceScaleMarkerFontBrush();

        public virtual SolidBrush PriceScaleMarkerBrush() => base.GetPriceScaleMarkerBrush();

        public virtual SolidBrush PriceScaleMarkerFontBrush() => base.GetPriceScaleMarkerFontBrush();

        internal override NativeCursors GetCursor(ChartMouseNativeEventArgs args) => Cursor(args);

        internal override string GetToolTipText(ChartMouseNativeEventArgs args) => TooltipText(args);

        internal virtual NativeCursors Cursor(ChartMouseNativeEventArgs e) => base.GetCursor(e);

        internal virtual string TooltipText(ChartMouseNativeEventArgs e) => base.GetToolTipText(e);
    }
}
