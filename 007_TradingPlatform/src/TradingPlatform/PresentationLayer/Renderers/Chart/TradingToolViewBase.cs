using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.IO.Compression;
using System.Threading.Tasks;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.Chart.Tools.View.TradingTools;
using TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.Chart.Tools.View.TradingTools.Controls;
using static TradingPlatform.PresentationLayer.Plugins.Resources;
using TradingPlatform.PresentationLayer.Plugins.Riskmatix.Data;
using TradingPlatform.PresentationLayer.Plugins.Views;
using TradingPlatform.PresentationLayer.Renderers.Chart;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// Base class for trading tool views.
    /// </summary>
    public abstract partial class TradingToolViewBase : ToolView, IDisposable
    {
        /// <summary>
        /// Trading object controller for handling trading operations.
        /// </summary>
        protected TradingObjectControl tradingObjectController;

        protected bool hovered;

        protected const string PLACE_CONFIRM = "ConfirmOrderPlacement";
        protected const string MODIFY_CONFIRM = "ConfirmOrderPositionModification";
        protected const string CANCEL_CONFIRM = "ConfirmOrderCancellation";
        protected const int BUTTON_SIZE = 18;
        protected const int CLOSE_BUTTON_PADDING = 5;

        public ChartTradingToolsRenderer myRenderer;
        protected OrderRequestParameters orderParameters;
        protected Action cancel;
        protected Action reset;

        public static Pen orderGrayPen;
        public static SolidBrush SlTpPlatebrush;
        public static SolidBrush grayBrush;
        public static SolidBrush buyBrush;
        public static SolidBrush sellBrush;
        public static SolidBrush buyBrushHover;
        public static SolidBrush sellBrushHover;
        public static SolidBrush buyBrush80PercentOpacity;
        public static SolidBrush sellBrush80PercentOpacity;
        public static Pen buyPen50PercentOpacity;
        public static Pen sellPen50PercentOpacity;
        public static Pen buyPen;
        public static Pen sellPen;
        public static Pen buy80PercentOpacityPen;
        public static Pen sell80PercentOpacityPen;
        public static Pen bindLinePen;
        public static Brush TextBrush;
        public static Brush TradePlateBackBrush;
        public static Font tradeFont;

        protected const string PositionIconGlyph = "\uE93D";
        protected const string OrderIconGlyph = "\uE93B";
        protected const string CloseCrossGlyph = "\uE900";
        protected const string AdditionalActionsGlyph = "\uE921";
        protected static Font IconsFont;

        #region Buy

        /// <summary>
        /// Gets or sets a value indicating whether to draw the SL line.
        /// </summary>
        public bool DrawSlLine { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether to draw the TP line.
        /// </summary>
        public bool DrawTpLine { get; set; }

        #endregion

        public bool DrawBindLines = true;
        private bool visibleInCurrentView = true;

        protected Rectangle iconRect = new Rectangle(0, 0, BUTTON_SIZE, BUTTON_SIZE);
        protected Rectangle infoRect = Rectangle.Empty;
        protected Rectangle actionButton = Rectangle.Empty;
        protected Rectangle collapseButton = Rectangle.Empty;
        protected Rectangle trailingButton = Rectangle.Empty;
        protected Rectangle removeButton = Rectangle.Empty;

        /// <summary>
        /// Gets or sets a value indicating whether the trading tool is hovered.
        /// </summary>
        public virtual bool Hovered { get => hovered; set => hovered = value; }

        /// <summary>
        /// Gets or sets a value indicating whether the trading tool is highlighted.
        /// </summary>
        public virtual bool HighlightRequired { get; set; }
        #region Abstract members

        /// <summary>
        /// Gets the ID of the trading tool.
        /// </summary>
        public abstract string ID { get; }

        /// <summary>
        /// Gets the price of the trading tool.
        /// </summary>
        public abstract double Price { get; }
        /// <summary>
        /// Gets the descriptive text for the trading tool.
        /// </summary>
        /// <returns>A list of strings representing the description.</returns>
        public abstract List<string> DescriptionText();
        /// <summary>
        /// Updates the trading tool's state.
        /// </summary>
        public abstract void Updated();

        /// <summary>
        /// Cancels any ongoing moving operations.
        /// </summary>
        public abstract void CancelMoving();

        /// <summary>
        /// Gets the part of the trading tool located under the given point.
        /// </summary>
        protected abstract ToolSelectionType GetCurrentSelection(int x, int y);

        /// <summary>
        /// Resets the mouse related state.
        /// </summary>
        protected abstract void ResetMouse();

        /// <summary>
        /// Gets or sets a value indicating whether the trading tool is collapsed.
        /// </summary>
        public abstract bool Collapsed { get; set; }

        #endregion

        #region Chart abstract members implementation

        /// <inheritdoc cref="ToolView.AllowTrackCursor"/>
        public override bool AllowTrackCursor => false;

        /// <inheritdoc cref="ToolView.AllowProcessDoubleClick"/>
        public override bool AllowProcessDoubleClick(ChartMouseNativeEventArgs e)
        {
            return false;
        }

        /// <summary>
        /// Gets or sets a value indicating whether the trading tool is visible in the current view.
        /// </summary>
        public bool VisibleInCurrentView { get => visibleInCurrentView; protected set => visibleInCurrentView = value; }

        /// <inheritdoc cref="ToolView.Visible"/>
        public override bool Visible => true;
        #endregion

        /// <summary>
        /// Each view gets its own data cache tool from the base constructor.
        /// </summary>
        public TradingToolViewBase() : base(new TradingToolBaseDataCacheTool())
        {
        }

        /// <summary>
        /// The pens, brushes and fonts are static, so every trading tool view shares one set. The
        /// theme subscription is also static and is attached once per type, not once per instance.
        /// </summary>
        static TradingToolViewBase()
        {
            tradeFont = Resources.Fonts.Regular9F;
            IconsFont = Resources.Fonts.IconsFont10;
            // The brushes must exist before the theme handler is attached, because drawing code
            // reads these fields directly.
            InitializeBrushes();
            Application.Instance.Themes.SelectedThemeChanged += OnSelectedThemeChanged;
        }

        protected override Selection CreateSetection()
        {
            return new OrderToolSelection(this);
        }

        private static void InitializeBrushes()
        {
            // Alpha 204 is 80% of 255 and alpha 127 is about 50%. The pens copy the colour from
            // the brushes built just above, so the brushes must be created first.
            var theme = Application.Instance.Themes.SelectedTheme;

            orderGrayPen = new Pen(Color.Gray);
            grayBrush = new SolidBrush(Color.Gray);
            buyBrush = new SolidBrush(theme.BuyColor);
            sellBrush = new SolidBrush(theme.SellColor);
            buyBrushHover = new SolidBrush(theme.BuyHoverColor);
            sellBrushHover = new SolidBrush(theme.SellHoverColor);
            buyBrush80PercentOpacity = new SolidBrush(Color.FromArgb(204, theme.BuyColor));
            sellBrush80PercentOpacity = new SolidBrush(Color.FromArgb(204, theme.SellColor));
            TextBrush = new SolidBrush(theme.PrimaryTextColor);
            bindLinePen = new Pen(theme.SecondaryTextColor);
            buyPen50PercentOpacity = new Pen(Color.FromArgb(127, buyBrush.Color));
            sellPen50PercentOpacity = new Pen(Color.FromArgb(127, sellBrush.Color));
            buy80PercentOpacityPen = new Pen(Color.FromArgb(204, buyBrush.Color));
            sell80PercentOpacityPen = new Pen(Color.FromArgb(204, sellBrush.Color));
            buyPen = new Pen(buyBrush.Color);
            sellPen = new Pen(sellBrush.Color);
            // These two plate backgrounds are fixed RGB values and do not follow the selected
            // theme.
            TradePlateBackBrush = new SolidBrush(Color.FromArgb(37, 46, 55));
            SlTpPlatebrush = new SolidBrush(Color.FromArgb(83, 92, 101));
        }

        internal override void OnSelectionStateChanged(SelectionState state)
        {
        }

        /// <summary>
        /// A theme change assigns new pen and brush objects to the static fields. Code that keeps
        /// its own reference to an old object goes on drawing in the previous colours, so read the
        /// fields at draw time.
        /// </summary>
        private static void OnSelectedThemeChanged(object sender, ThemesEventArgs e)
        {
            InitializeBrushes();
        }

        /// <summary>
        /// The PnL is computed from the order's price, side, symbol, account and total quantity,
        /// and the result is turned into a string.
        /// </summary>
        public static string FuturesSlTp(Order order, double offset)
        {
            return Core.Instance.CalculatePnL(new PnLRequestParameters
            {
                Symbol = order.Symbol,
                Account = order.Account,
                OpenPrice = order.Price,
                Side = order.Side,
                Quantity = order.TotalQuantity
            }).NetPnL.ToString();
        }

        /// <summary>
        /// This overload returns the position's current net PnL as a string.
        /// </summary>
        public static string FuturesSlTp(Position position, double offset)
        {
            return position.NetPnL.ToString();
        }

        /// <summary>
        /// The pointer must travel 5 pixels after the press before a move starts.
        /// </summary>
        protected override int MinDistanceForStartMoving => 5;

        /// <summary>
        /// Sets the error mode for the trading tool.
        /// </summary>
        /// <param name="errorMode">True to enable error mode, otherwise false.</param>
        public virtual void SetErrorMode(bool errorMode)
        {
            // Before a controller is assigned, the call does nothing.
            if (tradingObjectController != null)
            {
                tradingObjectController.ErrorMode = errorMode;
            }
        }

        /// <inheritdoc cref="ToolView.ProcessActivate"/>
        public override bool ProcessActivate(int x, int y, Rectangle screenRect)
        {
            // The press records which part of the tool was under the cursor. It also records the Y
            // pixel as the starting coordinate for a price move, and only does so when the base
            // class accepted the activation.
            if (base.ProcessActivate(x, y, screenRect))
            {
                ((OrderToolSelection)selection).MouseDownHover = GetCurrentSelection(x, y);
                movingState.InitialPriceCoord = y;
                return true;
            }
            return false;
        }
        /// <inheritdoc cref="ToolView.ProcessMouseMove"/>
        internal override void HandleMouseMove(ChartMouseNativeEventArgs e)
        {
            // A redraw is requested only when the hovered part changes, not on every mouse move.
            ToolSelectionType oldSelectionType = GetCurrentSelection(e.Location.X, e.Location.Y);
            if (((OrderToolSelection)selection).CurrentHover != oldSelectionType)
            {
                ((OrderToolSelection)selection).CurrentHover = oldSelectionType;
                e.NeedRedraw = true;
            }
        }

        internal override void HandleMouseDown(ChartMouseNativeEventArgs e)
        {
            // A press refreshes the hovered part in the same way as a move.
            ToolSelectionType oldSelectionType = GetCurrentSelection(e.Location.X, e.Location.Y);
            if (((OrderToolSelection)selection).CurrentHover != oldSelectionType)
            {
                ((OrderToolSelection)selection).CurrentHover = oldSelectionType;
                e.NeedRedraw = true;
            }
        }
        internal override void HandleMouseUp(ChartMouseNativeEventArgs e)
        {
            // Releasing the button always clears the hover, and a redraw is requested only if
            // something was highlighted.
            if (((OrderToolSelection)selection).CurrentHover != ToolSelectionType.None)
            {
                ((OrderToolSelection)selection).CurrentHover = ToolSelectionType.None;
                e.NeedRedraw = true;
            }
        }

        internal virtual NativeCursors GetCursor(ChartMouseNativeEventArgs e)
        {
            return NativeCursors.None;
        }

        internal virtual string GetToolTipText(ChartMouseNativeEventArgs e)
        {
            // The icon and the collapse button share one tooltip, whose text depends on the
            // current Collapsed state. Null means no tooltip is shown.
            switch (((OrderToolSelection)selection).CurrentHover)
            {
                case ToolSelectionType.Icon:
                case ToolSelectionType.Collapse: return Collapsed ? LabelsRegistry.SslTpExpanded : LabelsRegistry.SslTpCollapse;
                case ToolSelectionType.Action: return LabelsRegistry.SmodifyOrCancelAll;
                case ToolSelectionType.Trailing: return Labels.Resume_Trailing;
                case ToolSelectionType.SL: return LabelsRegistry.SmodifySl;
                case ToolSelectionType.TP: return LabelsRegistry.SmodifyTp;
                case ToolSelectionType.None:
                default:
                    return null;
            }
        }

        /// <summary>
        /// Releases unmanaged and - optionally - managed resources.
        /// </summary>
        public override void Dispose()
        {
            // This only drops the renderer reference. The shared static brushes are left alive for
            // other instances.
            myRenderer = null;
        }

        /// <summary>
        /// Gets the confirmation message text based on the order parameters.
        /// </summary>
        /// <returns>The confirmation message text.</returns>
        protected virtual string GetConfirmationMessageText()
        {
            // Returns null when the parameters have no order type. The quantity is shown in lots
            // when the application is set to display lots for this symbol type.
            return orderParameters.OrderType?.GetConfirmMessage(orderParameters, new FormatSettings
            {
                DisplayQuantityInLots = Application.Instance.NeedDisplayQuantityInLots(orderParameters.Symbol.SymbolType)
            });
        }

        /// <summary>
        /// Callback method for handling confirmation results.
        /// </summary>
        /// <param name="messageBoxResult">The result of the message box.</param>
        protected void OnConfirmationCallback(MessageBoxResult messageBoxResult)
        {
            // Only a Yes answer sends a request; any other answer calls cancel. The request runs
            // on a worker thread, so cancel and reset may be called off the UI thread.
            if (messageBoxResult == MessageBoxResult.Yes)
            {
                Task.Run(() =>
                {
                    TradingOperationResult result;

                    // Any type other than Place is treated as a modification and cast to
                    // ModifyOrderRequestParameters.
                    if (orderParameters.Type == RequestType.Place)
                    {
                        result = Core.Instance.PlaceOrder(orderParameters as PlaceOrderRequestParameters);
                        // Only a placement failure shows a trading error; a failed modify just
                        // calls cancel.
                        if (result != null && result.Status == TradingOperationResultStatus.Failure)
                        {
                            Application.Instance.Notifications.ShowTradingError(result.Message);
                        }
                    }
                    else
                    {
                        // Invalid modify parameters call cancel and return without contacting the
                        // core.
                        if (!orderParameters.IsValid())
                        {
                            cancel?.Invoke();
                            return;
                        }
                        result = Core.Instance.ModifyOrder(orderParameters as ModifyOrderRequestParameters);
                    }

                    // A failure reverts the tool through cancel, and success calls reset.
                    if (result.Status == TradingOperationResultStatus.Failure)
                    {
                        cancel?.Invoke();
                    }
                    else
                    {
                        reset?.Invoke();
                    }
                });
            }
            else
            {
                cancel?.Invoke();
            }

            // This runs right after the task starts, without waiting for it, and it runs whatever
            // the answer was.
            tradingObjectController?.CollapseSlTp();
        }

        /// <summary>
        /// Shows a notification indicating that trading is locked.
        /// </summary>
        protected void ShowLockTradingMessage()
        {
            Application.Instance.Notifications.ShowNotification(Labels.TradingLockedTitle, Labels.TradingLockedHeader, Labels.TradingLockedMessage, NativeWindowDefaultPositionType.CenterScreen, null);
        }
        /// <summary>
        /// Holds the part under the cursor at press time and the part hovered now. Both start at
        /// None.
        /// </summary>
        protected class OrderToolSelection : Selection
        {
            public ToolSelectionType MouseDownHover = ToolSelectionType.None;
            public ToolSelectionType CurrentHover = ToolSelectionType.None;

            public OrderToolSelection(ToolView tool) : base(tool)
            {
            }
        }
        /// <summary>
        /// Enum representing the selection types for the trading tool.
        /// </summary>
        protected enum ToolSelectionType
        {
            /// <summary>
            /// No selection.
            /// </summary>
            None,
            /// <summary>
            /// Line selection.
            /// </summary>
            Line,
            /// <summary>
            /// Icon selection.
            /// </summary>
            Icon,
            /// <summary>
            /// Stop Loss selection.
            /// </summary>
            SL,
            /// <summary>
            /// Take Profit selection.
            /// </summary>
            TP,
            /// <summary>
            /// Action button selection.
            /// </summary>
            Action,
            /// <summary>
            /// Collapse button selection.
            /// </summary>
            Collapse,
            /// <summary>
            /// Info block selection.
            /// </summary>
            Info,
            /// <summary>
            /// Trailing stop selection.
            /// </summary>
            Trailing,
            /// <summary>
            /// Order removal block selection.
            /// </summary>
            Remove
        }
    }
    /// <summary>
    /// Lets trading tools be grouped when their Y coordinates collide. ShiftedYCoord is null while
    /// the tool is drawn at its original Y.
    /// </summary>
    public interface ITradingToolVisualGroupingSupport
    {
        int? ShiftedYCoord { get; set; }
        int OriginalYCoord { get; }
        double OriginalPrice { get; }
        bool DrawPointer { get; set; }
        int MaxX { get; }
        int Heigth { get; }
        Pen PriceLinePen { get; }
        bool TradeWasModified { get; }
        /// <summary>
        /// The default group hooks do nothing, so implementers override them only when they need
        /// group state.
        /// </summary>
        public void InitiateGroupState()
        {
        }
        public void ResetGroupState(TradingToolsAlignment TradingToolsAlignment)
        {
        }

        bool CollapsedByGroup { get; set; }
        bool InGroup { get; set; }
    }
}
