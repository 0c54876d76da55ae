/*
 * Draws a generic tree of TreeNode-derived nodes with GDI+ into the off-screen buffer held in bg,
 * and turns mouse and keyboard input into selection, check, collapse and scroll changes. The nodes
 * in _nodes are flattened into plainArray, a depth-first list of visible rows. DrawBitmap lays out
 * rows from topNodeIndex through RecalcAllNodeRects and UpdateNodeRects, then draws the scroll bar
 * and the nodes. Input handlers call HitTest against the rectangles laid out by the last paint,
 * change node state and set bg.IsDirty to ask for a repaint. Structural changes set
 * needRecreatePlainArray so the list is rebuilt on the next paint, and afterPaintAction runs
 * scroll clamping once layout has refreshed scrollNodesCount and scrollVisibleCount. A derived
 * class must assign _nodes and call CallAfterCreated, and width and height stay zero until
 * OnResize runs.
 */
namespace TradingPlatform.PresentationLayer.Renderers.GDI.Tree;

using System;
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.ScrollBar;
using TradingPlatform.PresentationLayer.Renderers.Table;

/// <summary>
/// TNode is constrained to TreeNode because child lists are typed as TreeNode and are cast back to
/// TNode throughout, so every node placed under a tree of TNode must itself be a TNode or those
/// casts throw.
/// </summary>
public abstract class AbstractTree<TNode> : BackgroundRenderer, ILocalizable, IDisposable, IDrawable where TNode : TreeNode
{
    /// <summary>
    /// OnAnimationTimerTick auto-scrolls only once scrollTickCounter has reached this value; the
    /// counter is reset to zero whenever ScrollDirection changes to a different value.
    /// </summary>
    private const int SCROLL_START_DELAY = 1000;

    #region Public constants
    public const int PADDING_LEFT = 5;
    public const int COLLAPSER_WIDTH = 20;
    public const int CHECKBOX_WIDTH = 20;
    /// <summary>
    /// The thumb is drawn SCROLL_WIDTH + 1 pixels wide, and both track and thumb start SCROLL_WIDTH
    /// + 2 pixels from the right edge; the row clip in DrawBitmap stops at the same x.
    /// </summary>
    public const int SCROLL_WIDTH = 4;
    public const int ACTION_SIZE = 16;
    /// <summary>
    /// NODE_TEXT_HEIGHT is one pixel taller than the row and the text rectangle starts two pixels
    /// above it, so a row's text box spans curY - 2 to curY + 23 and slightly overlaps its
    /// neighbours.
    /// </summary>
    public const int NODE_TEXT_HEIGHT = 25;
    /// <summary>
    /// Row pitch: UpdateNodeRects advances curY by this for every row, and RecalcAllNodeRects
    /// divides the usable height by it to get visibleNodesCount.
    /// </summary>
    public const int NODE_HEIGHT = 24;
    /// <summary>
    /// Multiplied by node.Level to indent each nesting level; UpdateNodeRects subtracts 3, so Level
    /// 1 starts at x 7 and Level 2 at x 17.
    /// </summary>
    public const int LEVEL_PADDING = 10;
    #endregion

    #region Variables
    protected bool isQuickTreeTable;
    /// <summary>
    /// Direction read by OnAnimationTimerTick for automatic scrolling; None turns it off. Writes
    /// should go through ScrollDirection so the tick counter is reset.
    /// </summary>
    private ScrollingType scrollDirection;
    private readonly ScrollAnimationRenderer scrollAnimation;
    private int scrollStep;
    private int scrollTickCounter;
    private TreeSelectionMode selectionType;
    /// <summary>
    /// Root nodes, assigned by the derived class. CreatePlainArray, HitTest, FindParentNode,
    /// ExpandAll and CallAfterCreated dereference it without a null check, so it must be set before
    /// the first paint, input event or CallAfterCreated.
    /// </summary>
    protected NodesCollection<TNode> _nodes;

    #region Protected

    /// <summary>
    /// Flattened depth-first list of rows. Hidden nodes and the descendants of collapsed nodes are
    /// left out. Indices into it are the row numbers used by topNodeIndex, scrolling, Shift range
    /// selection and keyboard navigation.
    /// </summary>
    protected List<TNode> plainArray;

    #endregion

    #region Private

    /// <summary>
    /// Selection in the order nodes were added. SelectedNode reads index 0 (the Shift anchor),
    /// while keyboard handlers act on the last entry. SetNodeSelected adds without a duplicate
    /// check, so with RecursiveSelect a node can appear more than once.
    /// </summary>
    private readonly List<TNode> selectedNodes;
    private bool suspendDrawing;
    /// <summary>
    /// -1 means no drag is under way; the constructor and OnMouseUp reset both indices to -1.
    /// </summary>
    private int dragStartIndex;
    private int dragTargetIndex;
    private int dropIndex;
    /// <summary>
    /// Pixels above the first row; it is added to curY before layout and subtracted from height
    /// when computing visibleNodesCount.
    /// </summary>
    private int paddingTop;
    /// <summary>
    /// One-shot callback that DrawBitmap runs after drawing and then clears. It lets scroll
    /// clamping use the scrollNodesCount and scrollVisibleCount refreshed by that paint. Only the
    /// last assignment before a paint runs, and a paint that returns early for EmptyTableText
    /// leaves it pending.
    /// </summary>
    private Action afterPaintAction;
    /// <summary>
    /// Node whose scroll into view EnsureDisplayed could not do yet because it was not in
    /// plainArray; DrawBitmap retries once after the next layout.
    /// </summary>
    private TNode nodeToDisplay;
    /// <summary>
    /// True while the thumb is being dragged; it stops OnMouseMove from fading the thumb when the
    /// pointer slips off it.
    /// </summary>
    private bool isScrollDragging;

    #endregion

    #region Public

    /// <summary>
    /// Allow to drag&drop nodes to change to node parent
    /// </summary>
    public bool AllowNodeReorder;

    /// <summary>
    /// Allow to drop nodes
    /// </summary>
    public bool AllowDropNodes;

    public bool DrawDragDropPosition;

    /// <summary>
    /// Collapse states keyed by NodeId. What a stored value means depends on NodeState; see
    /// SaveCollapsedState.
    /// </summary>
    public Dictionary<string, bool> NodeCollapsedState;

    /// <summary>
    /// When using NodeSelectionType.Text tree fires NodeDoubleClick event only if you clicked on node text.
    /// If RowLikeHitTest is true tree will fire NodeDoubleClick event when you click anywhere in tree row.
    /// </summary>
    public bool RowLikeHitTest;

    /// <summary>
    /// Drawn instead of rows when plainArray is empty; null or empty draws a blank tree.
    /// </summary>
    public string EmptyTableText;

    /// <summary>
    /// Which node level use as start: 1 - for TreeView like render with root node, 0 - QuickMenu likw - no uppper root element
    /// </summary>
    public int StartNodeLevel;

    public bool SuspendPaint;
    #endregion
    #endregion

    #region Properties

    public bool IsQuickTreeTable => isQuickTreeTable;

    private ScrollingType ScrollDirection
    {
        get => scrollDirection;
        set
        {
            // The counter is reset only on a real change, so assigning the same direction again
            // does not restart the delay.
            if (scrollDirection != value)
                scrollTickCounter = 0;

            scrollDirection = value;
        }
    }

    public TreeSelectionMode SelectionType
    {
        get => selectionType;
        set => selectionType = value;
    }
    public bool SuspendDrawing
    {
        get => suspendDrawing;
        set
        {
            // Setting true only makes DrawBitmap paint nothing. Setting false forces a full
            // rebuild of plainArray, hands CheckCurrentScrollBar to bg.AfterPaintCall and asks for
            // a repaint.
            suspendDrawing = value;
            if (!suspendDrawing)
            {
                needRecreatePlainArray = true;
                bg.AfterPaintCall = CheckCurrentScrollBar;
                bg.IsDirty = true;
            }
        }
    }

    /// <summary>
    /// With Text, UpdateNodeRects makes NodeRectangle as wide as the measured content, so non-row
    /// hit tests only hit the text area; any other value makes it span the row width less 3 pixels.
    /// </summary>
    public NodeSelectionType NodeSelectionType;

    #region Default Font

    #pragma warning disable IDE1006 // Naming Styles

    private System.Drawing.Font font;

    #pragma warning restore IDE1006 // Naming Styles

    /// <inheritdoc />
    public virtual Font Font
    {
        get => this.font;
        set => this.font = value;
    }

    #endregion

    #region Background Color

    private Color backColor;

    public Color BackColor
    {
        get => this.backColor;
        set => this.backColor = value;
    }

    #endregion

    #region String Format

    public StringFormat StringFormatCenterCenter;

    /// <summary>
    /// NoWrap keeps each label on one line inside its 25-pixel text box; the ellipsis variant is
    /// used only for the symbol description, whose width is what remains of the row.
    /// </summary>
    private readonly StringFormat nearCenterFormat;
    private readonly StringFormat nearCenterEllipsisFormat;

    #endregion

    /// <summary>
    /// Returns the first entry of selectedNodes or null. Setting it replaces the whole selection
    /// with the value, where null clears it, repaints and raises SelectionChanged.
    /// </summary>
    public TNode SelectedNode
    {
        get
        {
            if (selectedNodes.Count > 0)
                return selectedNodes[0];

            return null;
        }
        set => SelectNode(value, true, true);
    }

    public List<TNode> SelectedNodes => selectedNodes;

    public int PaddingTop
    {
        get => paddingTop; 
        protected set => paddingTop = value;
    }

    /// <summary>
    /// Both rectangles are computed in DrawVerticalScrollBar and read by HitTest and the mouse
    /// handlers, so they reflect the last paint; their widths are 0 while the scroll bar is hidden.
    /// </summary>
    private Rectangle scrollBarRect;
    private Rectangle scrollThumbRect;

    public bool IsVerticalScrollVisible => isVerticalScrollVisible;

    /// <summary>
    /// Theme-dependent brushes recreated by OnThemeChanged; DrawNode and DrawNodeText use them
    /// directly, so they must exist before the first paint.
    /// </summary>
    protected SolidBrush selectedNodeBackgroundBrush;
    protected SolidBrush nodeDefaultTextBrush;
    protected SolidBrush nodeSelectedTextBrush;
    protected SolidBrush nodeInstrumentDescriptionTextBrush;

    /// <summary>
    /// forDrawing only applies to root nodes: with false, a collapsed root still has its children
    /// listed, but children are added with the default true, so collapsed nodes further down still
    /// hide their descendants. Building the list also rewrites Level and HasVisibleChildren and
    /// clears the rectangles of visited nodes until the next layout.
    /// </summary>
    public List<TNode> AllNodes => new(CreatePlainArray(false));

    /// <summary>
    /// Allow apply drag and drop function
    /// </summary>
    public bool AllowDrop
    {
        get => this.allowDrop;
        set => this.allowDrop = value;
    }

    /// <summary>
    /// Set by RecalcAllNodeRects when plainArray holds more rows than visibleNodesCount.
    /// </summary>
    protected bool isVerticalScrollVisible;

    private bool allowDrop;
    /// <summary>
    /// Index in plainArray of the first drawn row. Apart from the reset to 0 when everything fits,
    /// every change goes through NormalizeTopIndex.
    /// </summary>
    private int topNodeIndex;
    /// <summary>
    /// Copied from Bounds in OnResize; layout, clipping and hit tests use these, so they are 0
    /// until the first resize.
    /// </summary>
    protected int width;
    protected int height;
    protected Point lastMouseDown;
    protected Point lastMouseMove;

    /// <summary>
    /// Row count and visible capacity captured by the last DrawVerticalScrollBar call.
    /// NormalizeTopIndex clamps against these rather than the live plainArray, and a paint that
    /// draws EmptyTableText does not refresh them.
    /// </summary>
    private int scrollNodesCount; 
    private int scrollVisibleCount; 
    protected TreeMovingType movingType;

    /// <summary>
    /// Hover hit from the last mouse move (used to decide whether to repaint) and press hit from
    /// the last mouse down (cleared on mouse up).
    /// </summary>
    protected TreeHitTestInfo lastMouseMoveHitTest;
    protected TreeHitTestInfo lastMouseDownHitTest;

    private TreeNodeMouseHandler nodeDoubleClick;

    private EventHandler selectionChanged;

    private TreeNodeMouseHandler nodeAfterTextClicked;

    private TreeNodeMouseHandler nodeAfterCheckChanged;

    private TreeNodeMouseHandler nodeAfterCollapseChanged;

    private TreeDragDropEventsHanlder afterNodeDrop;
    private TreeDragDropEventsHanlder beforeNodeDrop;
    private TreeDragDropEventsHanlder beforeNodeStartDrag;
    private TreeDragDropEventsHanlder nodeDropFeedback;
    /// <summary>
    /// Set by structural changes such as collapse, removal, clear or un-suspending. The next
    /// RecalcAllNodeRects then rebuilds plainArray; without it the old row list is kept and only
    /// its rectangles are reset.
    /// </summary>
    private bool needRecreatePlainArray;

    #endregion

    /// <summary>
    /// When true, SetNodeSelected also selects or deselects every descendant, hidden and collapsed
    /// ones included.
    /// </summary>
    public bool RecursiveSelect;
    /// <summary>
    /// Chooses which collapse states SaveCollapsedState records; None records nothing.
    /// </summary>
    public NodeStateEnum NodeState = NodeStateEnum.None;

    /// <summary>
    /// (height - PaddingTop) / NODE_HEIGHT with integer division, so a partly visible last row is
    /// not counted: height 200 and padding 0 give 8.
    /// </summary>
    private int visibleNodesCount;

    /// <summary>
    /// Distance from the thumb top to the pointer at press time; OnMouseMove subtracts it so the
    /// thumb keeps its grip point instead of jumping to the pointer.
    /// </summary>
    private int scrollDragOffsetY;

    /// <summary>
    /// Each accessor uses a lock-free loop: combine with a snapshot of the field, publish only if
    /// the field still holds that snapshot, otherwise retry with the newer value, so concurrent
    /// adds and removes are not lost. The other events below use the same pattern. This one is
    /// raised from OnMouseDoubleClick whenever a node is hit.
    /// </summary>
    public event TreeNodeMouseHandler NodeDoubleClick
    {
        add
        {
            TreeNodeMouseHandler eventHandler;
            var obj = nodeDoubleClick;
            do
            {
                eventHandler = obj;
                var newValue = (TreeNodeMouseHandler)Delegate.Combine(eventHandler, value);
                obj = System.Threading.Interlocked.CompareExchange(ref nodeDoubleClick, newValue, eventHandler);
            } while (obj != eventHandler);
        }
        remove
        {
            TreeNodeMouseHandler eventHandler;
            var obj = nodeDoubleClick;
            do
            {
                eventHandler = obj;
                var newValue = (TreeNodeMouseHandler)Delegate.Remove(eventHandler, value);
                obj = System.Threading.Interlocked.CompareExchange(ref nodeDoubleClick, newValue, eventHandler);
            } while (obj != eventHandler);
        }
    }

    /// <summary>
    /// Raised by SelectNode when raiseEvents is true, which includes setting SelectedNode, and once
    /// after a Shift range or SelectAll. SelectUpDown passes false, so arrow-key moves do not raise
    /// it.
    /// </summary>
    public event EventHandler SelectionChanged
    {
        add
        {
            EventHandler eventHandler;
            var obj = selectionChanged;
            do
            {
                eventHandler = obj;
                var newValue = (EventHandler)Delegate.Combine(eventHandler, value);
                obj = System.Threading.Interlocked.CompareExchange(ref selectionChanged, newValue, eventHandler);
            } while (obj != eventHandler);
        }
        remove
        {
            EventHandler eventHandler;
            var obj = selectionChanged;
            do
            {
                eventHandler = obj;
                var newValue = (EventHandler)Delegate.Remove(eventHandler, value);
                obj = System.Threading.Interlocked.CompareExchange(ref selectionChanged, newValue, eventHandler);
            } while (obj != eventHandler);
        }
    }

    /// <summary>
    /// Allow to define custom function after user left-click on the node text 
    /// </summary>
    public event TreeNodeMouseHandler NodeAfterTextClicked
    {
        // Raised from OnMouseDown whenever a press hits node text, for any mouse button, before
        // the selection changes.
        add
        {
            TreeNodeMouseHandler eventHandler;
            var obj = nodeAfterTextClicked;
            do
            {
                eventHandler = obj;
                var newValue = (TreeNodeMouseHandler)Delegate.Combine(eventHandler, value);
                obj = System.Threading.Interlocked.CompareExchange(ref nodeAfterTextClicked, newValue, eventHandler);
            } while (obj != eventHandler);
        }
        remove
        {
            TreeNodeMouseHandler eventHandler;
            var obj = nodeAfterTextClicked;
            do
            {
                eventHandler = obj;
                var newValue = (TreeNodeMouseHandler)Delegate.Remove(eventHandler, value);
                obj = System.Threading.Interlocked.CompareExchange(ref nodeAfterTextClicked, newValue, eventHandler);
            } while (obj != eventHandler);
        }
    }

    public event TreeNodeMouseHandler NodeAfterCheckChanged
    {
        // Raised by SetCheckState once for the toggled node, after its descendants and ancestors
        // have been updated; SetNodesCheckState does not raise it.
        add
        {
            TreeNodeMouseHandler eventHandler;
            var obj = nodeAfterCheckChanged;
            do
            {
                eventHandler = obj;
                var newValue = (TreeNodeMouseHandler)Delegate.Combine(eventHandler, value);
                obj = System.Threading.Interlocked.CompareExchange(ref nodeAfterCheckChanged, newValue, eventHandler);
            } while (obj != eventHandler);
        }
        remove
        {
            TreeNodeMouseHandler eventHandler;
            var obj = nodeAfterCheckChanged;
            do
            {
                eventHandler = obj;
                var newValue = (TreeNodeMouseHandler)Delegate.Remove(eventHandler, value);
                obj = System.Threading.Interlocked.CompareExchange(ref nodeAfterCheckChanged, newValue, eventHandler);
            } while (obj != eventHandler);
        }
    }

    public event TreeNodeMouseHandler NodeAfterCollapseChanged
    {
        // Raised by SetCollapsed on every call, even with refresh false or an unchanged state;
        // recursive collapse raises it once per node of the subtree.
        add
        {
            TreeNodeMouseHandler eventHandler;
            var obj = nodeAfterCollapseChanged;
            do
            {
                eventHandler = obj;
                var newValue = (TreeNodeMouseHandler)Delegate.Combine(eventHandler, value);
                obj = System.Threading.Interlocked.CompareExchange(ref nodeAfterCollapseChanged, newValue, eventHandler);
            } while (obj != eventHandler);
        }
        remove
        {
            TreeNodeMouseHandler eventHandler;
            var obj = nodeAfterCollapseChanged;
            do
            {
                eventHandler = obj;
                var newValue = (TreeNodeMouseHandler)Delegate.Remove(eventHandler, value);
                obj = System.Threading.Interlocked.CompareExchange(ref nodeAfterCollapseChanged, newValue, eventHandler);
            } while (obj != eventHandler);
        }
    }

    public event TreeDragDropEventsHanlder AfterNodeDrop
    {
        add
        {
            TreeDragDropEventsHanlder eventHandler;
            var obj = afterNodeDrop;
            do
            {
                eventHandler = obj;
                var newValue = (TreeDragDropEventsHanlder)Delegate.Combine(eventHandler, value);
                obj = System.Threading.Interlocked.CompareExchange(ref afterNodeDrop, newValue, eventHandler);
            } while (obj != eventHandler);
        }
        remove
        {
            TreeDragDropEventsHanlder eventHandler;
            var obj = afterNodeDrop;
            do
            {
                eventHandler = obj;
                var newValue = (TreeDragDropEventsHanlder)Delegate.Remove(eventHandler, value);
                obj = System.Threading.Interlocked.CompareExchange(ref afterNodeDrop, newValue, eventHandler);
            } while (obj != eventHandler);
        }
    }

    public event TreeDragDropEventsHanlder BeforeNodeDrop
    {
        add
        {
            TreeDragDropEventsHanlder eventHandler;
            var obj = beforeNodeDrop;
            do
            {
                eventHandler = obj;
                var newValue = (TreeDragDropEventsHanlder)Delegate.Combine(eventHandler, value);
                obj = System.Threading.Interlocked.CompareExchange(ref beforeNodeDrop, newValue, eventHandler);
            } while (obj != eventHandler);
        }
        remove
        {
            TreeDragDropEventsHanlder eventHandler;
            var obj = beforeNodeDrop;
            do
            {
                eventHandler = obj;
                var newValue = (TreeDragDropEventsHanlder)Delegate.Remove(eventHandler, value);
                obj = System.Threading.Interlocked.CompareExchange(ref beforeNodeDrop, newValue, eventHandler);
            } while (obj != eventHandler);
        }
    }

    public event TreeDragDropEventsHanlder BeforeNodeStartDrag
    {
        // Raised from OnMouseMove once a NodeDrag press has moved more than 3 pixels; Node and
        // DragNode both hold the node under the press point.
        add
        {
            TreeDragDropEventsHanlder eventHandler;
            var obj = beforeNodeStartDrag;
            do
            {
                eventHandler = obj;
                var newValue = (TreeDragDropEventsHanlder)Delegate.Combine(eventHandler, value);
                obj = System.Threading.Interlocked.CompareExchange(ref beforeNodeStartDrag, newValue, eventHandler);
            } while (obj != eventHandler);
        }
        remove
        {
            TreeDragDropEventsHanlder eventHandler;
            var obj = beforeNodeStartDrag;
            do
            {
                eventHandler = obj;
                var newValue = (TreeDragDropEventsHanlder)Delegate.Remove(eventHandler, value);
                obj = System.Threading.Interlocked.CompareExchange(ref beforeNodeStartDrag, newValue, eventHandler);
            } while (obj != eventHandler);
        }
    }
    public event TreeDragDropEventsHanlder NodeDropFeedback
    {
        add
        {
            TreeDragDropEventsHanlder eventHandler;
            var obj = nodeDropFeedback;
            do
            {
                eventHandler = obj;
                var newValue = (TreeDragDropEventsHanlder)Delegate.Combine(eventHandler, value);
                obj = System.Threading.Interlocked.CompareExchange(ref nodeDropFeedback, newValue, eventHandler);
            } while (obj != eventHandler);
        }
        remove
        {
            TreeDragDropEventsHanlder eventHandler;
            var obj = nodeDropFeedback;
            do
            {
                eventHandler = obj;
                var newValue = (TreeDragDropEventsHanlder)Delegate.Remove(eventHandler, value);
                obj = System.Threading.Interlocked.CompareExchange(ref nodeDropFeedback, newValue, eventHandler);
            } while (obj != eventHandler);
        }
    }
    /// <summary>
    /// Tree rendering contructor.
    /// </summary>
    /// <param name="window">Value of the WindowObj property of target rendering window.</param>
    public AbstractTree(INativeWindow window) : base(window, BufferedGraphicRequiredThreadType.LowPriority)
    {
        #region Subscribe to mouse events
        // A press with Clicks == 2 is routed by _OnMouseDown to OnMouseDoubleClick and then to
        // OnMouseDown.
        this.SubscribeMouseEvents(this.NativeControl);
        #endregion

        this.scrollDirection = ScrollingType.None;

        // Multi enables Ctrl and Shift selection and Ctrl+A; it also makes OnMouseDown ignore
        // non-left buttons after raising NodeAfterTextClicked.
        this.SelectionType = TreeSelectionMode.Multi;
        this.movingType = TreeMovingType.None;

        this.dragStartIndex = -1;
        this.dragTargetIndex = -1;

        DrawDragDropPosition = true;
        RowLikeHitTest = true;
        StartNodeLevel = 1;
        NodeSelectionType = NodeSelectionType.Text;

        this.Font = Resources.Fonts.TableDefault;
        // Removed again in Dispose; while subscribed, the application instance holds a reference
        // to this tree.
        Application.Instance.AnimationTimerTick += this.OnAnimationTimerTick;

        this.nearCenterFormat = new StringFormat
        {
            Alignment = StringAlignment.Near,
            LineAlignment = StringAlignment.Center,
            FormatFlags = StringFormatFlags.NoWrap
        };

        this.nearCenterEllipsisFormat = new StringFormat
        {
            Alignment = StringAlignment.Near,
            LineAlignment = StringAlignment.Center,
            Trimming = StringTrimming.EllipsisCharacter,
            FormatFlags = StringFormatFlags.NoWrap
        };

        this.StringFormatCenterCenter = new StringFormat
        {
            Alignment = StringAlignment.Center,
            LineAlignment = StringAlignment.Center
        };

        // needRecreatePlainArray starts false, so rows appear only after something requests a
        // rebuild, for example RecreatePlainUpdate, SuspendDrawing = false or a collapse change.
        this.plainArray = new List<TNode>();
        this.NodeCollapsedState = new Dictionary<string, bool>();

        this.selectedNodes = new List<TNode>();

        // Localize and OnThemeChanged are virtual, so derived overrides run before the derived
        // constructor body. OnThemeChanged creates the brushes DrawNode needs.
        this.Localize();

        this.OnThemeChanged();

        // NEW SCROLL
        this.scrollAnimation = new ScrollAnimationRenderer(new Action(this.OnScrollAnimationChanged));
    }

    #region Methods

    public virtual void Localize()
    {

    }

    /// <summary>
    /// Derived classes call this after assigning _nodes. Clearing the collection then also clears
    /// the selection and the row list; calling it twice subscribes twice.
    /// </summary>
    protected void CallAfterCreated()
    {
        this._nodes.OnClear += OnNodesCleared;
    }

    protected override void DrawBitmap(Graphics gr)
    {
        if (SuspendDrawing) return;

        // The start row is copied so layout, scroll bar and drawing share one value;
        // RecalcAllNodeRects may set the copy and topNodeIndex to 0 when no scrolling is needed.
        var freezedVerticalScrollPos = this.topNodeIndex;

        this.RecalcAllNodeRects(gr, ref freezedVerticalScrollPos);

        // Only when there are no rows. Returning here skips the scroll bar, afterPaintAction and
        // nodeToDisplay, which stay pending.
        if (plainArray.Count == 0 && !string.IsNullOrEmpty(EmptyTableText))
        {
            // Centres the text with a 42-pixel left offset. For width 300 and text width 100,
            // startx is (300 - 100 - 42) / 2 = 79 and the text is drawn at x 121. When it does not
            // fit, startx is 0 or less and the text is centred in Bounds instead.
            var startx = (Bounds.Width - (int)gr.MeasureString(EmptyTableText, Font).Width - 42) / 2;

            if (startx > 0)
                gr.DrawString(EmptyTableText, Font, new SolidBrush(Application.Instance.Themes.SelectedTheme.PrimaryTextColor), startx + 42, Bounds.Height / 2 - Font.Height / 2);
            else
                gr.DrawString(EmptyTableText, Font, new SolidBrush(Application.Instance.Themes.SelectedTheme.PrimaryTextColor), Bounds, StringFormatCenterCenter);

            return;
        }

        DrawVerticalScrollBar(gr, freezedVerticalScrollPos);

        var scrollHasBeenSet = false;

        if (isVerticalScrollVisible)
        {
            scrollHasBeenSet = true;
            // The clip keeps rows off the scroll bar column and the bottom 3 pixels.
            gr.SetClip(new Rectangle(0, 0, width - SCROLL_WIDTH - 2, height - 3));
        }

        for (var i = freezedVerticalScrollPos; i < plainArray.Count; i++)
        {
            var node = plainArray[i];

            // Stops at the first row below the visible height, or at one RecalcAllNodeRects did
            // not lay out because its loop had already stopped.
            if (node.NodeRectangle.Top > height || node.NodeRectangle.IsEmpty)
                break;

            DrawNode(gr, node, Font);
        }

        if (scrollHasBeenSet)
            gr.ResetClip();

        if (this.afterPaintAction != null)
        {
            this.afterPaintAction();
            this.afterPaintAction = null;
        }

        // visibleNodesCount > 0 means a layout with real height has happened. nodeToDisplay is
        // cleared right after, so if the node is still missing from plainArray the retry is not
        // repeated.
        if (this.nodeToDisplay != null && this.visibleNodesCount > 0)
        {
            EnsureDisplayed(this.nodeToDisplay);
            this.nodeToDisplay = null;
        }
    }

    protected virtual void RecalcAllNodeRects(Graphics gr, ref int freezedVerticalScrollPos)
    {
        try
        {
            // A rebuild queues CheckCurrentScrollBar because the row count may have shrunk below
            // topNodeIndex. Otherwise every rectangle is cleared so rows scrolled above the top
            // keep no stale rectangle that HitTest, which walks the whole tree, could match.
            if (this.needRecreatePlainArray)
            {
                this.plainArray = CreatePlainArray();
                this.needRecreatePlainArray = false;
                this.afterPaintAction = CheckCurrentScrollBar;
            }
            else
            {
                var cnt = this.plainArray.Count;

                for (var i = 0; i < cnt; i++)
                    ResetNodeRectangle(this.plainArray[i]);
            }

            visibleNodesCount = (height - PaddingTop) / NODE_HEIGHT;
            this.isVerticalScrollVisible = plainArray.Count > visibleNodesCount;

            // When all rows fit, the view snaps to the top.
            if (!this.isVerticalScrollVisible)
            {
                this.topNodeIndex = freezedVerticalScrollPos = 0;
            }

            var curY = PaddingTop;
            var controlFont = Font;

            // Layout starts at the scroll position, so rows above it keep empty rectangles and
            // cannot be hit. It stops after the first row whose top passes height. The width
            // subtracts scrollBarRect.Width as set by the previous paint, 16 or 0.
            for (var i = freezedVerticalScrollPos; i < plainArray.Count; i++)
            {
                UpdateNodeRects(gr, plainArray[i], controlFont, ref curY, Bounds.Width - (this.isVerticalScrollVisible ? this.scrollBarRect.Width : 0));

                if (plainArray[i].NodeRectangle.Top > height)
                    break;
            }
        }
        catch (Exception ex)
        {
            // Exceptions are logged and swallowed; drawing continues with whatever rectangles were
            // set before the failure.
            Core.Instance.Loggers.Log(ex);
        }
    }

    protected List<TNode> CreatePlainArray(bool forDrawing = true)
    {
        // nodeLevel is passed by reference across roots. AddToPlainArray increments it before
        // children and decrements it after, so it returns to StartNodeLevel for each root.
        var nodeLevel = StartNodeLevel;

        var arr = new List<TNode>();
        var nodesCount = _nodes.Count;

        for (var i = 0; i < nodesCount; i++)
            AddToPlainArray(_nodes[i], ref arr, ref nodeLevel, forDrawing);

        return arr;
    }

    private void AddToPlainArray(TNode node, ref List<TNode> plainarr, ref int nodelevel, bool recursive = true)
    {
        // A hidden node is left out together with its whole subtree; when recursive, their
        // rectangles are cleared so hit tests ignore them.
        if (!node.Visible)
        {
            if (recursive)
                ForEachNode(node, this.ResetNodeRectangle);

            return;
        }

        node.Level = nodelevel;
        plainarr.Add(node);

        // A collapsed node is listed but its descendants are not, and their rectangles are
        // cleared.
        if (recursive && node.Collapsed)
        {
            ForEachNode(node, this.ResetNodeRectangle);
            return;
        }

        ResetNodeRectangle(node);
        nodelevel++;

        // Recomputed on each rebuild; UpdateNodeRects only draws a collapser when this is true or
        // ForceCollapser is set. Children are added with the default recursive true.
        node.HasVisibleChildren = false;
        var nodeCount = node.Nodes.Count;
        
        for (var i = 0; i < nodeCount; i++)
        {
            AddToPlainArray((TNode)node.Nodes[i], ref plainarr, ref nodelevel);
            if (node.Nodes[i].Visible)
                node.HasVisibleChildren = true;
        }

        nodelevel--;
    }

    private void DrawVerticalScrollBar(Graphics gr, int verticalScrollPos)
    {
        var plainarrCount = this.plainArray.Count;

        if (this.isVerticalScrollVisible)
        {
            this.scrollBarRect.X = this.width - SCROLL_WIDTH - 2;
            this.scrollBarRect.Y = 1;
            this.scrollBarRect.Width = ACTION_SIZE;
            this.scrollBarRect.Height = this.height - 3;

            this.scrollThumbRect.X = this.width - SCROLL_WIDTH - 2;
            this.scrollThumbRect.Width = SCROLL_WIDTH + 1;

            var barDrawPlace = this.scrollBarRect.Height;

            // Track pixels per row. Example: height 200 gives a track of 197; with 100 rows and 8
            // visible, nodeHeight is 1.97 and visiblePart 15.76.
            var nodeHeight = barDrawPlace / (double)plainarrCount;

            // Visible part is:
            var visiblePart = visibleNodesCount * nodeHeight;

            // define 17 pix min height
            var minimalScrollHeight = 17;
            // A thumb below 17 pixels is enlarged to 17 and the per-row step shrinks to keep its
            // bottom on the track. In the example: (197 - 17 + 15.76) / 100 = 1.9576. At the
            // largest top, 92, the thumb starts at 180 and ends at 197.
            if (visiblePart < minimalScrollHeight)
            {
                this.scrollThumbRect.Height = minimalScrollHeight;

                nodeHeight = (barDrawPlace - this.scrollThumbRect.Height + visiblePart) / plainarrCount;
            }
            else
                this.scrollThumbRect.Height = (int)visiblePart + 1;

            this.scrollThumbRect.Y = (int)(verticalScrollPos * nodeHeight);

            DrawScrollBar.DrawScrollBackground(gr, this.scrollBarRect, 255);
            DrawScrollBar.DrawVerticalScroll(gr, this.scrollThumbRect, DrawScrollBar.ScrollState.Default, this.scrollAnimation.CurrentScrollTransparency);
        }
        else
        {
            this.scrollBarRect.Width = 0;
            this.scrollThumbRect.Width = 0;
        }

        // The snapshot is stored even while the scroll bar is hidden; NormalizeTopIndex relies on
        // it.
        this.scrollNodesCount = plainarrCount;
        this.scrollVisibleCount = visibleNodesCount;
    }

    private void ResetNodeRectangle(TNode node)
    {
        node.NodeRectangle = Rectangle.Empty;
    }

    public void Refresher()
    {
        
    }

    /// <summary>
    /// Schedules AutoCheckScrollBar to clamp the scroll position after the next paint. The null
    /// check allows calls before the buffer exists.
    /// </summary>
    public void RedrawBuffer()
    {
        this.afterPaintAction = AutoCheckScrollBar;

        if (this.bg != null)
            this.bg.IsDirty = true;
    }

    protected virtual void DrawNode(Graphics gr, TNode node, Font controlFont)
    {
        // Width of the collapser column; it is 0 only for HideCollapser nodes, matching
        // expandPlace in UpdateNodeRects.
        var defaultMargin = 20;

        string str = null;
        // The collapser glyph uses this fixed colour, not the theme.
        var brushColor = System.Drawing.Color.FromArgb(83, 92, 101);
        var brush = new SolidBrush(brushColor);

        if (node.CollapserRectangle != Rectangle.Empty)
        {
            if (node.Collapsed)
                str = Resources.FontIcon.Char_ArrowDown;
            else
                str = Resources.FontIcon.Char_ArrowUp;

            if (lastMouseMoveHitTest != null && lastMouseMoveHitTest.Node == node && lastMouseMoveHitTest.ClickType == TreeHitTestInfoType.Collapser)
            {
                
            }
        }
        else if (node.HideCollapser)
        {
            defaultMargin = 0;
        }

        var activeFont = node.Font ?? controlFont;

        var checkBoxWidth = 20;

        if (!node.CheckBoxVisible)
            checkBoxWidth = 0;

        if (node.Selected)
        {
            // The selection band spans the full control width whatever NodeSelectionType is, so it
            // can extend past NodeRectangle.
            var selRect = new Rectangle
            {
                X = 0,
                Y = node.NodeRectangle.Y,
                Width = width,
                Height = node.NodeRectangle.Height
            };

            gr.FillRectangle(selectedNodeBackgroundBrush, selRect);
        }

        if (!string.IsNullOrEmpty(str))
            gr.DrawString(str, Resources.Fonts.IconsFont10, brush, node.CollapserRectangle, this.nearCenterFormat);

        // The image x is computed from NodeRectangle.X plus margin and checkbox width rather than
        // from ImageRectangle. Image_checked is drawn using node.Image's width and height, so a
        // node with Image_checked also needs Image.
        if (!node.ImageRectangle.IsEmpty && node.Image_checked is not null && node.Selected == true)
            gr.DrawImage(node.Image_checked, node.NodeRectangle.X + defaultMargin + checkBoxWidth + 1, node.TextRectangle.Y + node.TextRectangle.Height / 2 - node.Image.Height / 2, node.Image.Width, node.Image.Height);
        else if (!node.ImageRectangle.IsEmpty && node.Image is not null)
            gr.DrawImage(node.Image, node.NodeRectangle.X + defaultMargin + checkBoxWidth + 1, node.TextRectangle.Y + node.TextRectangle.Height / 2 - node.Image.Height / 2, node.Image.Width, node.Image.Height);

        if (!node.ImageRectangle.IsEmpty)
        {
            // A font glyph is drawn in addition to any bitmap, inside ImageRectangle.
            if (!string.IsNullOrEmpty(node.FontImageGlyph) && node.FontImageFont is not null && node.FontImageBrush is not null)
                gr.DrawString(node.FontImageGlyph, node.FontImageFont, node.FontImageBrush, node.ImageRectangle, this.nearCenterFormat);
        }

        DrawNodeText(gr, node, activeFont);
    }

    protected virtual void DrawNodeText(Graphics gr, TNode node, Font activeFont)
    {
        // Selected nodes always use the accent brush; otherwise a per-node TextBrush wins over the
        // theme default.
        gr.DrawString(node.Text, activeFont, !node.Selected ? (node.TextBrush ?? this.nodeDefaultTextBrush) : this.nodeSelectedTextBrush, node.TextRectangle, this.nearCenterFormat);
        // Description and count use the control Font, not the node's activeFont, although
        // UpdateNodeRects measures the count width with activeFont.
        if (node.DrawSymbolsDescription && !string.IsNullOrEmpty(node.SymbolDescription))
            gr.DrawString(Resources.FontIcon.SpaceChar + node.SymbolDescription + Resources.FontIcon.SpaceChar,
                Font,
                node.Selected ? this.nodeSelectedTextBrush : this.nodeInstrumentDescriptionTextBrush,
                node.InstrumentDescriptionRect,
                this.nearCenterEllipsisFormat);
        if (node.DrawInstrumentsCount)
            gr.DrawString(Resources.FontIcon.SpaceChar + node.InstrumentsCount.ToString() + Resources.FontIcon.SpaceChar, Font, !node.Selected ? (node.TextBrush ?? this.nodeDefaultTextBrush) : this.nodeSelectedTextBrush, node.InstrumentsCountRectangle, this.nearCenterFormat);
    }

    protected virtual void UpdateNodeRects(Graphics gr, TNode node, Font controlFont, ref int curY, int quickTreeWidth)
    {
        var activeFont = node.Font ?? controlFont;

        var checkBoxWidth = 20;

        if (!node.CheckBoxVisible)
            checkBoxWidth = 0;
        var expandPlace = 20;
        // HideCollapser nodes ignore their level and start at x 7; others start at Level * 10 - 3,
        // for example 17 for Level 2.
        var offsetX = (node.HideCollapser ? LEVEL_PADDING : node.Level * LEVEL_PADDING) - 3;

        // A collapser is laid out only for nodes with visible children or ForceCollapser. Its x is
        // Level * 10 + 1, 4 pixels inside NodeRectangle, so HitTestNode can find it inside the
        // node rectangle.
        if (!node.HideCollapser && ((node.Nodes.Count > 0 && node.HasVisibleChildren) || node.ForceCollapser))
        {
            node.CollapserRectangle.X = node.Level * LEVEL_PADDING + 1;
            node.CollapserRectangle.Y = curY;
            node.CollapserRectangle.Width = 20;
            node.CollapserRectangle.Height = NODE_HEIGHT;
        }
        else
            node.CollapserRectangle = Rectangle.Empty;

        if (node.HideCollapser)
            expandPlace = 0;

        node.CheckBoxRectangle.X = offsetX + expandPlace;
        node.CheckBoxRectangle.Y = curY + 1;
        node.CheckBoxRectangle.Width = checkBoxWidth;
        node.CheckBoxRectangle.Height = 17;

        // Bitmaps reserve their width plus 6 pixels; failing that, a complete font glyph reserves
        // its measured width; otherwise ImageRectangle is empty.
        var imageWidth = node.Image is not null ? node.Image.Width + 6 : 0;

        if (node.Image is not null)
        {
            imageWidth = node.Image.Width + 6;
        }
        else if (!string.IsNullOrEmpty(node.FontImageGlyph) && node.FontImageFont is not null && node.FontImageBrush is not null)
        {
            imageWidth = (int)gr.MeasureString(node.FontImageGlyph, node.FontImageFont).Width;
        }

        if (imageWidth > 0)
        {
            node.ImageRectangle.X = node.CheckBoxRectangle.Right;
            node.ImageRectangle.Y = curY + 2;
            node.ImageRectangle.Width = imageWidth;
            node.ImageRectangle.Height = NODE_HEIGHT;
        }
        else
            node.ImageRectangle = Rectangle.Empty;

        var instrumentsCountWidth = node.DrawInstrumentsCount ? (int)gr.MeasureString(Resources.FontIcon.SpaceChar + node.InstrumentsCount.ToString() + Resources.FontIcon.SpaceChar, activeFont).Width + 2 : 0;

        node.NodeRectangle.X = offsetX;
        node.NodeRectangle.Y = curY;
        node.NodeRectangle.Height = NODE_HEIGHT;
        // In Text mode the width is the measured text + 1 + collapser + image + checkbox + count.
        // For text 60 wide with a collapser and nothing else that gives 81, and the text rectangle
        // gets 61. In row mode it is quickTreeWidth - 3.
        node.NodeRectangle.Width = this.NodeSelectionType == NodeSelectionType.Text ? (int)gr.MeasureString(node.Text, activeFont).Width + 1 + expandPlace + imageWidth + checkBoxWidth + instrumentsCountWidth : quickTreeWidth - 3;

        node.TextRectangle.X = offsetX + expandPlace + imageWidth + checkBoxWidth;
        node.TextRectangle.Y = curY - 2;
        node.TextRectangle.Width = node.NodeRectangle.Width - expandPlace - imageWidth - checkBoxWidth - instrumentsCountWidth;
        node.TextRectangle.Height = NODE_TEXT_HEIGHT;

        if (node.DrawSymbolsDescription)
        {
            node.InstrumentDescriptionRect.X = node.TextRectangle.Right;
            node.InstrumentDescriptionRect.Y = curY;
            // The description fills the rest of the row up to SCROLL_WIDTH + 4 from the right
            // edge, whether or not the scroll bar is shown, and is not part of NodeRectangle.
            node.InstrumentDescriptionRect.Width = width - node.TextRectangle.Right - SCROLL_WIDTH - 4;
            node.InstrumentDescriptionRect.Height = NODE_HEIGHT;
        }
        else
            node.InstrumentDescriptionRect = Rectangle.Empty;

        if (node.DrawInstrumentsCount)
        {
            // The count follows the description when one is drawn, otherwise the text.
            node.InstrumentsCountRectangle.X = node.DrawSymbolsDescription ? node.InstrumentDescriptionRect.Right : node.TextRectangle.Right;
            node.InstrumentsCountRectangle.Y = curY;
            node.InstrumentsCountRectangle.Width = instrumentsCountWidth;
            node.InstrumentsCountRectangle.Height = NODE_HEIGHT;
        }
        else
            node.InstrumentsCountRectangle = Rectangle.Empty;

        curY += NODE_HEIGHT;
    }

    protected virtual void OnMouseDown(NativeMouseEventArgs e)
    {
        // The press is hit-tested in row mode when RowLikeHitTest is set, so a press anywhere on a
        // row counts as Text.
        this.lastMouseDownHitTest = HitTest(e.X, e.Y, RowLikeHitTest);

        if (lastMouseDownHitTest.ClickType == TreeHitTestInfoType.Text)
            this.nodeAfterTextClicked?.Invoke(this, new TreeNodeMouseEventArgs(lastMouseDownHitTest.Node, e.Button, e.Clicks, e.Delta, e.X, e.Y));

        // In Multi mode only the left button goes on to change state; in other modes any button
        // does.
        if (e.Button != NativeMouseButtons.Left && SelectionType == TreeSelectionMode.Multi)
            return;

        this.lastMouseDown = e.Location;

        this.movingType = TreeMovingType.None;

        switch (this.lastMouseDownHitTest.ClickType)
        {
            case TreeHitTestInfoType.VerticalScroll:

                // A press on the track jumps proportionally, multiplying before dividing: 100
                // rows, height 200 and y 50 give top 25, then clamped.
                var newTop = this.scrollNodesCount * e.Y / height;
                if (NormalizeTopIndex(ref newTop))
                {
                    this.topNodeIndex = newTop;
                    bg.IsDirty = true;
                }
                break;
            case TreeHitTestInfoType.ColumnMoving:

                this.movingType = TreeMovingType.ColumnMoving;
                break;
            case TreeHitTestInfoType.ColumnResize:

                this.movingType = TreeMovingType.ColumnResize;
                break;
            case TreeHitTestInfoType.VerticalScrollActiveZone:

                this.movingType = TreeMovingType.VerticalScroll;
                this.scrollDragOffsetY = e.Y - this.scrollThumbRect.Y; ;
                this.isScrollDragging = true;
                // Capture keeps delivering moves while the pointer leaves the control; OnMouseUp
                // releases it.
                this.NativeControl.CaptureMouse();
                break;
            case TreeHitTestInfoType.Collapser:

                SetCollapsed(this.lastMouseDownHitTest.Node, !this.lastMouseDownHitTest.Node.Collapsed);
                break;
            case TreeHitTestInfoType.CheckBox:

                // Toggles between Checked and Unchecked, so Indeterminate becomes Checked.
                SetCheckState(this.lastMouseDownHitTest.Node, this.lastMouseDownHitTest.Node.CheckState == CheckState.Checked ? CheckState.Unchecked : CheckState.Checked);
                break;
            case TreeHitTestInfoType.Text:

                if (AllowDrop || AllowNodeReorder)
                    this.movingType = TreeMovingType.NodeDrag;

                // The Ctrl test is an exact match, so Ctrl+Shift falls through to a plain single
                // selection.
                if (NativeControl.ModifierKeys == NativeModifierKeys.Control && SelectionType == TreeSelectionMode.Multi)
                    // clear selection [x] | toggle selection like in MS file manager (Ctrl key)
                    SelectNode(this.lastMouseDownHitTest.Node, !this.selectedNodes.Contains(this.lastMouseDownHitTest.Node), false);

                else if (NativeControl.ModifierKeys == NativeModifierKeys.Shift && selectedNodes.Count > 0 && SelectionType == TreeSelectionMode.Multi)
                {
                    // toggle select nodes between first and last selected (Shift key)
                    var start = this.plainArray.IndexOf(this.selectedNodes[0]);
                    
                    // The anchor is selectedNodes[0]; if it is not in plainArray the Shift press
                    // changes nothing.
                    if (start != -1)
                    {
                        // Clear selection
                        SelectNode(null, false, true);
                    
                        // The loop selects start through end inclusive in either direction: start
                        // 2, end 5 selects 2, 3, 4, 5 and stops when start reaches 6. If end
                        // equals start, inc is -1 and only that row is selected. The old anchor is
                        // added first, so repeated Shift-clicks keep the same anchor.
                        var end = this.plainArray.IndexOf(this.lastMouseDownHitTest.Node);
                    
                        var inc = end > start ? 1 : -1;
                    
                        for (; end + inc != start; start += inc)
                            if (this.plainArray[start] != null && this.plainArray[start].Visible)
                                SelectNode(this.plainArray[start], true, false, false, false);
                    
                        // Per-node repaint and events were suppressed, so one repaint and one
                        // SelectionChanged cover the range.
                        this.bg.IsDirty = true;
                        selectionChanged?.Invoke(this, EventArgs.Empty);
                    }
                }
                else
                    SelectNode(this.lastMouseDownHitTest.Node, true, true); // select current
                        
                break;
        }

        this.bg.IsDirty = true;
    }

    protected virtual void OnMouseMove(NativeMouseEventArgs e)
    {
        this.lastMouseMove = e.Location;

        // Hovering the thumb fades it fully in; leaving it fades back to 128 unless a drag is
        // under way.
        if (this.scrollThumbRect.Contains(e.Location))
            this.scrollAnimation.AnimateScrollShow(255);
        else if (this.scrollThumbRect.Contains(e.Location) == false && this.scrollAnimation.CurrentScrollTransparency > 128 && this.isScrollDragging == false)
            this.scrollAnimation.AnimateScrollHide(128);

        if (e.Button == NativeMouseButtons.Left && this.movingType == TreeMovingType.VerticalScroll)
        {
            // The same proportional mapping as a track click, with the grip offset removed so the
            // thumb follows the pointer.
            var i = this.scrollNodesCount * (e.Y - this.scrollDragOffsetY) / height;

            if (NormalizeTopIndex(ref i))
            {
                this.topNodeIndex = i;
                bg.IsDirty = true;
            }

            return;
        }
        else if (e.Button == NativeMouseButtons.Left && this.movingType == TreeMovingType.NodeDrag &&
            (Math.Abs(lastMouseMove.X - lastMouseDown.X) > 3 || Math.Abs(lastMouseMove.Y - lastMouseDown.Y) > 3))
        {
            // The drag starts after more than 3 pixels of movement on either axis. The node is
            // taken from the press point without row mode, and movingType is reset so the event
            // fires once per press.
            var tempHit = HitTest(lastMouseDown.X, lastMouseDown.Y);

            if (tempHit.Node is not null && this.beforeNodeStartDrag is not null)
            {
                var args = new TreeDragDropEvents
                {
                    Node = tempHit.Node,
                    DragNode = tempHit.Node
                };

                this.beforeNodeStartDrag.Invoke(this, args);
            }

            this.movingType = TreeMovingType.None;
            return;
        }

        var needRedraw = false;
        var hit = HitTest(e.X, e.Y);

        // A repaint is needed only when the hovered node or part changes, since DrawNode can react
        // to the hover hit.
        if (lastMouseMoveHitTest == null || lastMouseMoveHitTest.Node != hit.Node || lastMouseMoveHitTest.ClickType != hit.ClickType)
            needRedraw = true;

        lastMouseMoveHitTest = hit;

        if (needRedraw)
            bg.IsDirty = true;

        if (hit.Node is not null && !string.IsNullOrEmpty(hit.Node.ToolTipText))
            SetToolTip(hit.Node.ToolTipText);
        else
            SetToolTip(string.Empty);
    }

    /// <summary>
    /// Becomes null on mouse up, because OnMouseUp clears lastMouseDownHitTest.
    /// </summary>
    public TNode ClickedNode => lastMouseDownHitTest?.Node;

    private string currentToolTip;
    /// <summary>
    /// Pushes to the native control only on change, so the tooltip is not reassigned on every mouse
    /// move.
    /// </summary>
    public void SetToolTip(string newToolTip)
    {
        if (newToolTip != this.currentToolTip)
        {
            NativeControl.ToolTip = newToolTip;
            this.currentToolTip = newToolTip;
        }
    }

    protected virtual void OnMouseUp(NativeMouseEventArgs e)
    {
        this.dragStartIndex = -1;
        this.dragTargetIndex = -1;

        this.lastMouseDownHitTest = null;
        this.movingType = TreeMovingType.None;
        this.bg.IsDirty = true;
        this.isScrollDragging = false;

        this.NativeControl.ReleaseMouseCapture();
    }

    protected virtual void OnMouseDoubleClick(NativeMouseEventArgs e)
    {
        // This runs before OnMouseDown for the same press. A double click on text toggles collapse
        // here, while a collapser press returns and is toggled by OnMouseDown.
        var hit = HitTest(e.X, e.Y, RowLikeHitTest);

        if (hit.ClickType == TreeHitTestInfoType.Text && !hit.Node.HideCollapser)
            SetCollapsed(hit.Node, !hit.Node.Collapsed);
        
        if (hit.ClickType == TreeHitTestInfoType.Collapser)
            return;

        if (this.nodeDoubleClick != null && hit.Node != null)
            this.nodeDoubleClick(this, new TreeNodeMouseEventArgs(hit.Node));
    }

    public void CallOnMouseWheel(NativeMouseEventArgs e)
    {
        OnMouseWheel(e);
    }

    /// <summary>
    /// One row per 60 units of delta with integer division, so a standard 120 notch moves 2 rows
    /// and deltas below 60 move none. Negative delta scrolls down.
    /// </summary>
    protected virtual void OnMouseWheel(NativeMouseEventArgs e)
    {
        var newTop = this.topNodeIndex;

        if (e.Delta < 0)
            newTop += Math.Abs(e.Delta / 60);
        else if (e.Delta > 0)
            newTop -= Math.Abs(e.Delta / 60);

        if (NormalizeTopIndex(ref newTop))
        {
            this.topNodeIndex = newTop;
            bg.IsDirty = true;
        }
    }

    public void RemoveNode(TNode node)
    {
        List<TNode> parentNodes = null;
        List<TreeNode> parentChildNodes = null;
        // FindParentNode returns the direct parent. A node found nowhere, neither under a parent
        // nor among the roots, is left alone.
        var toplevelparent = FindParentNode(node, null);

        if (toplevelparent != null)
            parentChildNodes = toplevelparent.Nodes;
        else if (this._nodes.Contains(node))
            parentNodes = this._nodes;

        if (parentNodes != null || parentChildNodes != null)
        {
            // Only the removed node is deselected, not its descendants; List.Remove drops one
            // occurrence from selectedNodes.
            node.Selected = false;
            if (parentChildNodes != null)
                parentChildNodes.Remove(node);
            else
                parentNodes.Remove(node);

            if (this.selectedNodes.Contains(node))
                this.selectedNodes.Remove(node);

            this.afterPaintAction = CheckCurrentScrollBar;
            this.needRecreatePlainArray = true;

            this.bg.IsDirty = true;
        }
    }

    public virtual TreeHitTestInfo HitTest(int x, int y, bool rowMode = false)
    {
        var ret = new TreeHitTestInfo();

        // The scroll bar is tested first and only while visible; the thumb counts as the drag zone
        // and the rest of the track as a jump click.
        if (this.isVerticalScrollVisible && scrollBarRect.Contains(x, y))
        {
            if (this.scrollThumbRect.Contains(x, y))
                ret.ClickType = TreeHitTestInfoType.VerticalScrollActiveZone;
            else
                ret.ClickType = TreeHitTestInfoType.VerticalScroll;

            return ret;
        }

        // Nodes are searched in tree order and the first rectangle containing the point wins. With
        // no hit, Node stays null and ClickType keeps its default.
        for (var i = 0; i < this._nodes.Count; i++)
        {
            if (HitTestNode(this._nodes[i], x, y, ret, rowMode))
                return ret;
        }

        return ret;
    }

    public void SetNodeCheckState(TNode node, CheckState state, bool recursive = false, bool refresh = true)
    {
        // SetCheckState always cascades to descendants and ancestors and raises
        // NodeAfterCheckChanged; refresh only controls the repaint.
        SetCheckState(node, state, refresh);
    }

    /// <summary>
    /// Three passes: set every given node, push Checked down their subtrees, then recompute every
    /// parent bottom-up from the roots. No repaint and no events.
    /// </summary>
    public void SetNodesCheckState(List<TNode> nodes, CheckState state)
    {
        foreach (var n in nodes)
            n.CheckState = state;

        foreach (var n in nodes)
            ApplyCheckedToChildren(n);

        foreach (var n in this._nodes)
            UpdateCheckStatesUp(n);
    }

    /// <summary>
    /// A Checked node pushes Checked into its whole subtree; any other node only recurses to find
    /// Checked descendants, leaving its own subtree states otherwise untouched.
    /// </summary>
    private void ApplyCheckedToChildren(TNode node)
    {
        if (node.HasChildNodes)
        {
            if (node.CheckState == CheckState.Checked)
                SetChildrenCheckState(node, node.CheckState);
            else
            {
                foreach (TreeNode tn in node.Nodes)
                    ApplyCheckedToChildren((TNode)tn);
            }
        }
    }

    /// <summary>
    /// Post-order, so each child's state is settled before its parent is derived from it.
    /// </summary>
    private void UpdateCheckStatesUp(TNode node)
    {
        if (node.HasChildNodes)
        {
            foreach (TreeNode tn in node.Nodes)
                UpdateCheckStatesUp((TNode)tn);

            if (node.HasChildNodes)
                UpdateCheckStateByChildren(node);
        }
    }

    private static void UpdateCheckStateByChildren(TNode n)
    {
        if (n == null || !n.HasChildNodes)
            return;

        var hasCheckedChild = false;
        var hasUncheckedChild = false;
        var hasSemiCheckedChild = false;

        for (var i = 0; i < n.Nodes.Count; i++)
        {
            if (n.Nodes[i].CheckState == CheckState.Checked)
                hasCheckedChild = true;

            if (n.Nodes[i].CheckState == CheckState.Unchecked)
                hasUncheckedChild = true;

            if (n.Nodes[i].CheckState == CheckState.Indeterminate)
                hasSemiCheckedChild = true;
        }

        // All Checked gives Checked, all Unchecked gives Unchecked, and any mix or any
        // Indeterminate child gives Indeterminate; children Checked and Unchecked make the parent
        // Indeterminate.
        if (hasCheckedChild && !hasUncheckedChild && !hasSemiCheckedChild)
            n.CheckState = CheckState.Checked;
        else if (hasUncheckedChild && !hasCheckedChild && !hasSemiCheckedChild)
            n.CheckState = CheckState.Unchecked;
        else
            n.CheckState = CheckState.Indeterminate;
    }

    public void SetNodeCollapseState(TNode node, bool collapse, bool recursive = false, bool refresh = true)
    {
        // The recursive form applies the state to the whole subtree with per-node refresh off,
        // then requests one rebuild; each node still raises NodeAfterCollapseChanged and is saved
        // in NodeCollapsedState.
        if (recursive)
        {
            SetCollapsed(node, collapse, false);

            for (var i = 0; i < node.Nodes.Count; i++)
                SetNodeCollapseState((TNode)node.Nodes[i], collapse, recursive, false);

            this.needRecreatePlainArray = true;
            this.bg.IsDirty = true;
        }
        else
        {
            SetCollapsed(node, collapse, refresh);
        }
    }

    public TNode FindParentNode(TNode node, List<TreeNode> searchInNodes = null)
    {
        // The root list is copied on every top-level call. The search is depth-first, and
        // UpdateParentsCheckState repeats it once per ancestor level.
        if (searchInNodes == null)
            searchInNodes = this._nodes.ConvertAll(x => (TreeNode)x);

        try
        {
            for (var i = 0; i < searchInNodes.Count; i++)
            {
                if (searchInNodes[i].Nodes.Count == 0)
                    continue;

                if (searchInNodes[i].Nodes.Contains(node))
                    return searchInNodes[i] as TNode;

                if (searchInNodes[i].Nodes.Count <= 0)
                    continue;

                // Inner search
                var innerSearchResult = FindParentNode(node, searchInNodes[i].Nodes);
                if (innerSearchResult != null)
                    return innerSearchResult;
            }
        }
        catch { }

        return null;
    }

    /// <summary>
    /// Searches the descendants of node, not node itself, depth-first pre-order, returning the
    /// first match on text and optional predicate.
    /// </summary>
    public TreeNode FindNodeByText(TreeNode node, string str, Predicate<TreeNode> predicate = null)
    {
        foreach (TreeNode i in node.ChildNodes)
        {
            if (i.Text == str && (predicate == null || predicate(i)))
                return i;

            var n = FindNodeByText(i, str, predicate);

            if (n is not null)
                return n;
        }

        return null;
    }

    public void EnsureDisplayed(TNode node)
    {
        // Deferred when no rows exist yet or the node is not a row, for example because the list
        // has not been rebuilt.
        if (this.plainArray.Count == 0 && this._nodes.Count > 0)
        {
            this.nodeToDisplay = node;
            return;
        }

        var elemIndex = this.plainArray.IndexOf(node);

        if (elemIndex == -1)
        {
            this.nodeToDisplay = node;
            return;
        }

        if (elemIndex >= this.topNodeIndex && elemIndex < topNodeIndex + visibleNodesCount)
            return;

        // A row above the view becomes the top row; a row below becomes the last visible row:
        // index 20 with 8 visible gives top 13, rows 13 to 20.
        var newTop = elemIndex < topNodeIndex
            ? elemIndex
            : elemIndex - (visibleNodesCount - 1);

        if (NormalizeTopIndex(ref newTop))
        {
            this.topNodeIndex = newTop;
            this.bg.IsDirty = true;
        }
    }

    /// <summary>
    /// Runs on the collection's OnClear. Selection is cleared with an event, and the stale row list
    /// is emptied so nothing draws or hit-tests removed nodes before the rebuild.
    /// </summary>
    private void OnNodesCleared()
    {
        if (this.selectedNodes.Count > 0)
            SelectNode(null, false, true);

        this.plainArray.Clear();

        this.needRecreatePlainArray = true;
    }

    private bool HitTestNode(TNode node, int x, int y, TreeHitTestInfo hit, bool rowMode = false)
    {
        var rc = node.NodeRectangle;

        // Row mode widens only the containment test to the full width; the collapser and checkbox
        // tests still use their own rectangles.
        if (rowMode)
        {
            rc.X = 0;
            rc.Width = width;
        }

        if (rc.Contains(x, y))
        {
            // The collapser is tested before the checkbox; everything else in the row, including
            // image and count, counts as Text.
            if (node.CollapserRectangle.Contains(x, y))
                hit.ClickType = TreeHitTestInfoType.Collapser;
            else if (node.CheckBoxRectangle.Contains(x, y))
                hit.ClickType = TreeHitTestInfoType.CheckBox;
            else
                hit.ClickType = TreeHitTestInfoType.Text;

            hit.Node = node;

            return true;
        }

        var nodesCount = node.Nodes.Count;

        // Children of collapsed nodes are still visited, but their rectangles are empty, so
        // Contains never matches them.
        for (var i = 0; i < nodesCount; i++)
            if (HitTestNode((TNode)node.Nodes[i], x, y, hit, rowMode))
                return true;

        return false;
    }

    public bool ProcessKeyDown(NativeKeyEventArgs keyData)
    {
        if (!IsDisableNavigationKey())
        {
            if (keyData.Key == NativeKey.Left || keyData.Key == NativeKey.Subtract)
            {
                if (this.selectedNodes.Count > 0)
                {
                    // Left or minus collapses the last selected node when it has children and is
                    // expanded; otherwise the selection moves to its parent. The key is reported
                    // handled even with no selection.
                    if (this.selectedNodes[this.selectedNodes.Count - 1].HasChildNodes &&
                        !this.selectedNodes[this.selectedNodes.Count - 1].Collapsed)
                        SetCollapsed(this.selectedNodes[this.selectedNodes.Count - 1], true);
                    else
                    {
                        // Go to Parent node
                        var parent = FindParentNode(this.selectedNodes[this.selectedNodes.Count - 1]);

                        if (parent is not null)
                            SelectedNode = parent;
                    }
                }

                keyData.Handled = true;
                return true;
            }

            if (keyData.Key == NativeKey.Right || keyData.Key == NativeKey.Add)
            {
                if (this.selectedNodes.Count > 0)
                {
                    var item = this.selectedNodes[this.selectedNodes.Count - 1];

                    // Right or plus expands a collapsed node, even a leaf; an expanded node with
                    // children passes the selection to its first child.
                    if (item.Collapsed)
                        SetCollapsed(item, false);
                    else if (item.HasChildNodes)
                    {
                        //Goto to first subnode
                        var treeNode = item.Nodes[0];

                        if (treeNode is not null)
                            SelectedNode = (TNode)treeNode;
                    }
                }

                keyData.Handled = true;
                return true;
            }

            if (keyData.Key == NativeKey.Up)
            {
                MoveSelection(true);

                keyData.Handled = true;
                return true;
            }

            if (keyData.Key == NativeKey.Down)
            {
                MoveSelection(false);

                keyData.Handled = true;
                return true;
            }

            // Toggle CheckBox
            if (keyData.Key == NativeKey.Space)
            {
                // Space toggles every selected node with a visible checkbox, each through
                // SetCheckState with its own cascade and event.
                foreach (var node in this.selectedNodes)
                {
                    if (node is { CheckBoxVisible: true })
                        SetCheckState(node, node.CheckState == CheckState.Checked ? CheckState.Unchecked : CheckState.Checked);
                }

                keyData.Handled = true;
                return true;
            }

            // HasFlag also accepts Ctrl+Shift+A, unlike the exact Ctrl match used for mouse
            // clicks.
            if (NativeControl.ModifierKeys.HasFlag(NativeModifierKeys.Control) && keyData.Key == NativeKey.A && SelectionType == TreeSelectionMode.Multi)
            {
                // Select All
                SelectAll();

                keyData.Handled = true;
                return true;
            }
        }

        // Keys not handled here return false so the caller can process them.
        return false;
    }

    /// <summary>
    /// Returning true disables all keyboard handling in ProcessKeyDown.
    /// </summary>
    protected virtual bool IsDisableNavigationKey()
    {
        return false;
    }

    private void SetCollapsed(TNode node, bool collapsed, bool refresh = true)
    {
        node.Collapsed = collapsed;

        // Saved before the refresh, so NodeCollapsedState is already current when handlers of
        // NodeAfterCollapseChanged run.
        SaveCollapsedState(node, collapsed);

        if (refresh)
        {
            this.afterPaintAction = AutoCheckScrollBar;
            this.needRecreatePlainArray = true;

            this.bg.IsDirty = true;
        }

        this.nodeAfterCollapseChanged?.Invoke((object)this, new TreeNodeMouseEventArgs(node));
    }

    private void SetCheckState(TNode node, CheckState state, bool refresh = true)
    {
        node.CheckState = state;

        // Descendants are set first, then ancestors are recomputed, so the event sees a consistent
        // tree.
        SetChildrenCheckState(node, state);
        UpdateParentsCheckState(node);

        if (refresh)
            bg.IsDirty = true;

        nodeAfterCheckChanged?.Invoke((object)this, new TreeNodeMouseEventArgs(node));
    }

    /// <summary>
    /// Sets the node and every descendant, hidden and collapsed ones included.
    /// </summary>
    private void SetChildrenCheckState(TNode node, CheckState state)
    {
        if (node.CheckState != state)
        {
            node.CheckState = state;
        }

        var nodesCount = node.Nodes.Count;

        for (var i = 0; i < nodesCount; i++)
            SetChildrenCheckState((TNode)node.Nodes[i], state);
    }

    private void UpdateParentsCheckState(TNode node)
    {
        // Each level searches from the roots again; the walk ends at a root, whose parent is null.
        var parent = (TNode)FindParentNode(node);

        if (parent != null)
        {
            UpdateCheckStateByChildren(parent);
            UpdateParentsCheckState(parent);
        }
    }

    private void SelectNode(TreeNode node, bool selected, bool clearCurrentSelection, bool redraw = true, bool raiseEvents = true)
    {
        // Clearing deselects every listed node, including those added by RecursiveSelect. A null
        // node with clearCurrentSelection clears all, and the event is raised even when nothing
        // changed.
        if (clearCurrentSelection)
        {
            for (var i = 0; i < this.selectedNodes.Count; i++)
                selectedNodes[i].Selected = false;

            this.selectedNodes.Clear();
        }

        SetNodeSelected(node, selected);

        if (redraw)
            this.bg.IsDirty = true;

        if (raiseEvents)
            this.selectionChanged?.Invoke((object)this, EventArgs.Empty);
    }

    /// <summary>
    /// Вернуть все выделенные элементы без дубликатов
    /// </summary>
    public List<TNode> UniqueSelectedItems
    {
        // Keeps the first occurrence of each node, in selection order.
        get
        {
            var result = new List<TNode>();
            var set = new HashSet<TNode>();

            foreach (var value in this.selectedNodes)
            {
                if (set.Contains(value) == false)
                    result.Add(value);

                set.Add(value);
            }

            return result;
        }
    }

    private void SetNodeSelected(TreeNode node, bool selected)
    {
        if (node == null)
            return;

        node.Selected = selected;

        if (selected)
            this.selectedNodes.Add((TNode)node);
        else
            this.selectedNodes.Remove((TNode)node);

        // Descendants are visited whether hidden or not, and each is added to selectedNodes even
        // if already present.
        if (RecursiveSelect && node.HasChildNodes)
        {
            foreach (TreeNode sn in node.Nodes)
                SetNodeSelected(sn, selected);
        }
    }

    public override void OnResize()
    {
        try
        {
            width = Bounds.Width;
            height = Bounds.Height;

            // The buffer is resized only for a positive size, so a minimised or zero-height
            // control keeps its old buffer.
            if (width > 0 && height > 0)
            {
                bg.Resize(width, height);
                bg.IsDirty = true;
            }

            base.OnResize();
        }
        catch { }
    }

    private bool NormalizeTopIndex(ref int n)
    {
        // Clamps into 0 .. scrollNodesCount - scrollVisibleCount. With 100 rows and 8 visible, 95
        // becomes 92; with fewer rows than capacity the bound is negative and the result is 0.
        // Returns whether the clamped value differs from topNodeIndex.
        if (n + this.scrollVisibleCount >= this.scrollNodesCount)
            n = scrollNodesCount - this.scrollVisibleCount;

        if (n < 0)
            n = 0;

        if (this.topNodeIndex != n)
            return true;

        return false;
    }

    /// <summary>
    /// Clamps without a rebuild. CheckCurrentScrollBar below also rebuilds plainArray when clamping
    /// moved the top row; both are meant to run after a paint.
    /// </summary>
    public void AutoCheckScrollBar()
    {
        var newmTop = this.topNodeIndex;

        if (NormalizeTopIndex(ref newmTop))
        {
            this.topNodeIndex = newmTop;
            bg.IsDirty = true;
        }
    }

    public void CheckCurrentScrollBar()
    {
        var newmTop = this.topNodeIndex;

        if (NormalizeTopIndex(ref newmTop))
        {
            this.topNodeIndex = newmTop;
            this.needRecreatePlainArray = true;

            bg.IsDirty = true;
        }
    }

    /// <summary>
    /// Only sets the flag; Refresher does nothing, so the rebuild waits for a paint requested
    /// elsewhere.
    /// </summary>
    public void RecreatePlainUpdate()
    {
        this.needRecreatePlainArray = true;
        Refresher();
    }

    public void ExpandAll()
    {
        for (var i = 0; i < this._nodes.Count; i++)
            SetNodeCollapseState(this._nodes[i], false, true, false);

        this.needRecreatePlainArray = true;
        bg.IsDirty = true;
    }

    public void CollapseAll()
    {
        for (var i = 0; i < this._nodes.Count; i++)
            SetNodeCollapseState(this._nodes[i], true, true, false);

        this.needRecreatePlainArray = true;
        bg.IsDirty = true;
    }

    /// <summary>
    /// If the node is not a row, IndexOf returns -1 and the first row is selected when any row
    /// exists.
    /// </summary>
    public bool SelectNextNode(TNode node)
    {
        var index = this.plainArray.IndexOf(node);

        if (index < plainArray.Count - 1)
        {
            var item = plainArray[++index];

            SelectNode(item, true, true);
            EnsureDisplayed(item);

            bg.IsDirty = true;
            return true;
        }

        return false;
    }

    /// <summary>
    /// Returns false for the first row and for a node that is not a row.
    /// </summary>
    public bool SelectPrevNode(TNode node)
    {
        var index = this.plainArray.IndexOf(node);

        if (index > 0)
        {
            var item = this.plainArray[--index];

            SelectNode(item, true, true);
            EnsureDisplayed(item);

            bg.IsDirty = true;
            return true;
        }

        return false;
    }

    public void SelectAll()
    {
        try
        {
            // clear selection
            SelectNode(null, false, true);

            // Per-node repaint and events are suppressed; one repaint and one SelectionChanged
            // follow. Exceptions are swallowed.
            for (var i = 0; i < this.plainArray.Count; i++)
                if (this.plainArray[i].Visible)
                    SelectNode(this.plainArray[i], true, false, false, false);

            this.bg.IsDirty = true;
            this.selectionChanged?.Invoke(this, EventArgs.Empty);
        }
        catch
        {
        }
    }

    public void SelectUpDown(bool up)
    {
        try
        {
            if (this.selectedNodes.Count > 0)
            {
                var plainArrStart = this.plainArray.IndexOf(this.selectedNodes[0]);
                var plainArrEnd = this.plainArray.IndexOf(this.selectedNodes[this.selectedNodes.Count - 1]);

                // Shift toward the anchor shrinks the range by deselecting the last row. Example:
                // anchor row 3, last row 5, Shift+Up deselects row 5.
                if (NativeControl.ModifierKeys == NativeModifierKeys.Shift &&
                    (up && plainArrStart < plainArrEnd || !up && plainArrStart > plainArrEnd) &&
                    this.selectedNodes.Contains(plainArray[plainArrEnd]))
                {
                    # region SPEED UP
                    // Important - HERE MUST BE ONLY SELECTED NODES! If you disable selected node - also recursive
                    
                    SelectNode(this.plainArray[plainArrEnd], false, false, false, false);
                    
                    #endregion
                }
                else
                {
                    // Otherwise the end steps to the next visible row. Without Shift it replaces
                    // the selection; with Shift it is added. At either end the loop finds nothing
                    // and the selection is unchanged.
                    plainArrEnd += up ? -1 : 1;

                    while (up && plainArrEnd >= 0 || !up && plainArrEnd < plainArray.Count)
                    {
                        if (this.plainArray[plainArrEnd] != null && plainArray[plainArrEnd].Visible)
                        {
                            SelectNode(this.plainArray[plainArrEnd], true, NativeControl.ModifierKeys != NativeModifierKeys.Shift, false, false);
                            break;
                        }

                        plainArrEnd += up ? -1 : 1;
                    }
                }

                // Scrolls only when a row was reached, bringing the new last selected node into
                // view.
                if (plainArrEnd >= 0 && plainArrEnd < plainArray.Count)
                    EnsureDisplayed(this.selectedNodes[this.selectedNodes.Count - 1]);

                bg.IsDirty = true;
            }
        }
        catch
        {

        }
    }

    public void MoveSelection(bool up)
    {
        if (SelectedNode is not null)
            SelectUpDown(up);
    }

    public override void Dispose()
    {
        Application.Instance.AnimationTimerTick -= this.OnAnimationTimerTick;

        bg?.Dispose();
        base.Dispose();
    }

    private void ForEachNode(TNode parent, TreeNodeHandler action)
    {
        action(parent);
        // Applies action to the whole subtree, hidden nodes included, and recomputes
        // HasVisibleChildren along the way.
        parent.HasVisibleChildren = false;

        for (var i = 0; i < parent.Nodes.Count; i++)
        {
            ForEachNode((TNode)parent.Nodes[i], action);
            if (parent.Nodes[i].Visible)
                parent.HasVisibleChildren = true;
        }
    }

    public delegate void TreeNodeHandler(TNode node);

    private void SaveCollapsedState(TreeNode node, bool collapsed)
    {
        // Nodes without NodeId are not recorded. NodeState None matches no case and records
        // nothing.
        if (node.NodeId is null)
            return;

        switch (NodeState)
        {
            // All stores the actual state, true for collapsed.
            case NodeStateEnum.All:
                if (NodeCollapsedState.ContainsKey(node.NodeId))
                    NodeCollapsedState[node.NodeId] = collapsed;
                else
                    NodeCollapsedState.Add(node.NodeId, collapsed);
                break;
            // Collapsed keeps entries only for collapsed nodes, with value true, and removes them
            // on expand.
            case NodeStateEnum.Collapsed:
                if (collapsed)
                    if (NodeCollapsedState.ContainsKey(node.NodeId))
                        NodeCollapsedState[node.NodeId] = true;
                    else
                        NodeCollapsedState.Add(node.NodeId, true);
                else if (NodeCollapsedState.ContainsKey(node.NodeId))
                    NodeCollapsedState.Remove(node.NodeId);
                break;
            // Expanded keeps entries only for expanded nodes, also with value true, and removes
            // them on collapse.
            case NodeStateEnum.Expanded:
                if (!collapsed)
                {
                    if (NodeCollapsedState.ContainsKey(node.NodeId))
                        NodeCollapsedState[node.NodeId] = true;
                    else
                        NodeCollapsedState.Add(node.NodeId, true);
                }
                else if (NodeCollapsedState.ContainsKey(node.NodeId))
                {
                    NodeCollapsedState.Remove(node.NodeId);
                }

                break;
        }
    }

    /// <summary>
    /// Post-order walk over the subtree including node. Only entries with value true are applied,
    /// always as collapsed, and each one triggers a rebuild and NodeAfterCollapseChanged.
    /// </summary>
    public void UpdateCollapsedNodes(TreeNode node)
    {
        for (var i = 0; i < node.Nodes.Count; i++)
            UpdateCollapsedNodes(node.Nodes[i]);

        if (node.NodeId is not null && NodeCollapsedState.ContainsKey(node.NodeId) && NodeCollapsedState[node.NodeId])
            SetCollapsed((TNode)node, NodeCollapsedState[node.NodeId], true);
    }

    /// <summary>
    /// After the start delay, each tick moves one row in ScrollDirection, clamped by
    /// NormalizeTopIndex.
    /// </summary>
    private void OnAnimationTimerTick()
    {
        if (ScrollDirection == ScrollingType.None)
            return;

        if (this.scrollTickCounter < SCROLL_START_DELAY)
            return;

        var newTop = this.topNodeIndex;

        if (ScrollDirection == ScrollingType.VerticalScrollUp)
            newTop--;

        if (ScrollDirection == ScrollingType.VerticalScrollDown)
            newTop++;

        if (NormalizeTopIndex(ref newTop))
        {
            this.topNodeIndex = newTop;
            this.bg.IsDirty = true;
        }
    }

    /// <summary>
    /// Hands out the buffer's current image handle.
    /// </summary>
    public override IntPtr Render() => bg.CurrentImage;

    private void SubscribeMouseEvents(IRenderingNativeControl control)
    {
        control.MouseDownNative += this._OnMouseDown;
        control.MouseMoveNative += this._OnMouseMove;
        control.MouseUpNative += this._OnMouseUp;
        control.MouseWheelNative += this._OnMouseWheel;
        control.MouseEnterNative += this._OnMouseEnter;
        control.MouseLeaveNative += this._OnMouseLeave;
    }

    private void _OnMouseLeave(NativeMouseEventArgs _)
    {
         // Leaving fades the scroll bar to 0; entering shows it at 128, the level OnMouseMove
         // fades back to.
         scrollAnimation.AnimateScrollHide(0);
    }

    private void _OnMouseEnter(NativeMouseEventArgs _)
    {
        scrollAnimation.AnimateScrollShow(128);
    }

    private void _OnMouseWheel(NativeMouseEventArgs args)
    {
        OnMouseWheel(args);
    }

    private void _OnMouseUp(NativeMouseEventArgs args)
    {
        OnMouseUp(args);
    }

    private void _OnMouseMove(NativeMouseEventArgs args)
    {
        OnMouseMove(args);
    }

    private void _OnMouseDown(NativeMouseEventArgs args)
    {
        // Double-click handling runs first, then the normal press handling for the same event.
        if (args.Clicks == 2)
            OnMouseDoubleClick(args);

        OnMouseDown(args);
    }
    #endregion

    public override void OnThemeChanged()
    {
        base.OnThemeChanged();

        // The brushes are replaced on every theme change, and RedrawBuffer then repaints with them
        // and clamps the scroll position.
        this.BackColor = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;
        this.selectedNodeBackgroundBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.MiddleBackColor);
        this.nodeDefaultTextBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.PrimaryTextColor);
        this.nodeSelectedTextBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.AccentTextColor);
        this.nodeInstrumentDescriptionTextBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.SecondaryTextColor);
       
        this.RedrawBuffer();
    }

    private void OnScrollAnimationChanged()
    {
        // Every animation step repaints so the thumb's fading transparency is shown.
        this.bg.IsDirty = true;
    }

    /// <summary>
    /// Class represents object, which contains useful information about hit target.
    /// </summary>
    public class TreeHitTestInfo
    {
        /// <summary>
        /// Null when the hit is on the scroll bar or on no node.
        /// </summary>
        public TNode Node;
        public TreeHitTestInfoType ClickType;
    }
}
