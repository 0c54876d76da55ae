// Ladder trading objects: what src/_'s order, position and SL/TP tools (VisibleObject and its subclasses)
// stand on and the repository lacks, written from their calls. The order columns (TradingObjectsRendererBase) keep
// them under the names the renderer gives them.
global using TradingObjectsRendererBase = TradingPlatform.PresentationLayer.Renderers.Scalper.TradingObjectsRendererBase;
global using ScalperTakeProfitTool = 냤.ScalperTakeProfitTool;
global using VisibleObject = 난.VisibleObject;
global using VisibleObjectPaintingVariables = 너.VisibleObjectPaintingVariables;
global using VisibleObjectPaintingMode = 너.VisibleObjectPaintingMode;
global using IDraggableObject = 냣.IDraggableObject;
global using StopLossVisibleObject = 냤.ScalperStopLossTool;
global using TakeProfitVisibleObject = 냤.ScalperTakeProfitTool;
// A click an SL/TP tool answers is on its trailing-stop box (an action, no pop-up).
global using ActionButtonObject = 냤.ScalperSlTpToolBase;
using System.Collections.Generic;
using System.Drawing;

namespace 너
{
    /// <summary>How a tool is painted: in its own row, or as one half of a row it shares (no SL/TP buttons then).</summary>
    internal enum VisibleObjectPaintingMode
    {
        Default,
        낒냶넏
    }
}

namespace 냣
{
    /// <summary>A tool that can be dragged: 낒() ends the drag (commits the dragged price, or puts the tool back);
    /// 낒(Point) follows the mouse over the tool's arrow.</summary>
    internal interface IDraggableObject
    {
        void 낒();

        void 낒(Point location);
    }
}

namespace 넎
{
    /// <summary>An order or position tool: its SL/TP buttons make the stop-loss (낰) and take-profit (냯) tools.</summary>
    internal abstract class ScalperTradingObjectToolBase : SlTpToolItem, 냣.IDraggableObject
    {
        protected ScalperTradingObjectToolBase(TradingObjectsRendererBase owner) : base(owner)
        {
        }

        protected abstract 난.VisibleObject 낰();

        protected abstract 난.VisibleObject 냯();

        protected override 난.VisibleObject SelectionStopLossMode() => 낰();

        protected override 난.VisibleObject SelectionTakeProfitMode() => 냯();

        public virtual void 낒()
        {
        }

        void 냣.IDraggableObject.낒(Point location) => UpdateHoveredArrow(location);
    }

    /// <summary>Several tools of one kind at one price (낒넑냯: the tools).</summary>
    internal abstract class ScalperToolGroupBase<T> : ToolItemGroup<T>, 냣.IDraggableObject where T : 냣.ScalperToolItem
    {
        protected ScalperToolGroupBase(TradingObjectsRendererBase owner) : base(owner)
        {
        }

        protected List<T> 낒넑냯 => items;

        public virtual void 낒()
        {
        }

        void 냣.IDraggableObject.낒(Point location) => UpdateHoveredArrow(location);
    }
}

/// <summary>Hidden string tables the SL tool (src/_/ScalperStopLossTool.cs) reads: their data is absent, so each accessor returns a marker
/// made from its own name.</summary>
internal static class 넌
{
}

internal static class 넏
{
}

internal static class 널
{
}

internal static class 넓
{
    public static readonly string 냓냒 = "{냓냒}";

    public static string 냶() => "{냶}";

    public static string 낒냣() => "{낒냣}";

    public static string 낗냑() => "{낗냑}";

    public static string 낒너() => "{낒너}";
}

namespace TradingPlatform.PresentationLayer.Renderers.Scalper
{
    /// <summary>The SL tool's texts (a resource table absent from the repository): each returns a marker made from its
    /// own name.</summary>
    internal static class OnpaStrings
    {
        public static string ErrNoInfo => "{ErrNoInfo}";

        public static string SLApproxPrice => "{SLApproxPrice}";

        public static string ConfirmSLMoving => "{ConfirmSLMoving}";
    }
}
