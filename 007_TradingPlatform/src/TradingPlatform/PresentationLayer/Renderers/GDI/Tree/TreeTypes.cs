/*
 * Holds the tree's node model and the control that draws it. Each TreeNode owns a NodesCollection
 * of children. That collection sets each added child's parent and drawing target and indexes the
 * child by Tag hash code for lookup. Tree keeps a root collection with no parent node. It paints a
 * no-data message, then the base tree, then a round apply button in the bottom-right corner, which
 * handles hover and clicks before the base mouse handling does. Nodes sort by SortIndex, then by
 * the text around the first number and that number's value, then by text.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Text.RegularExpressions;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using static TradingPlatform.PresentationLayer.Plugins.Resources;
using TradingPlatform.PresentationLayer.Renderers.Table;

namespace TradingPlatform.PresentationLayer.Renderers.GDI.Tree
{
	/// <summary>
	/// Insert, Add, AddRange and Clear are declared with new, not override, so calls made through a
	/// List&lt;T&gt; reference reach the base methods and skip the parent and index bookkeeping.
	/// </summary>
	public class NodesCollection<T> : List<T> where T : TreeNode
	{
		public event Action OnClear;

		/// <summary>
		/// Each item's Drawable is stored in that item's own child collection, so this assignment
		/// cascades through the whole subtree.
		/// </summary>
		internal IDrawable Drawable
		{
			get => drawable;
			set
			{
				drawable = value;

				foreach (var item in this)
				{
					item.Drawable = drawable;
				}
			}
		}

		private IDrawable drawable;

		/// <summary>
		/// Keyed by Tag.GetHashCode(): tags with equal hash codes share one entry, and the
		/// later-added node replaces the earlier one.
		/// </summary>
		private readonly Dictionary<int, T> dictionary;

		private readonly T parentNode;

		public NodesCollection(T parentNode)
		{
			this.parentNode = parentNode;

			dictionary = new Dictionary<int, T>();
		}

		public new void Insert(int index, T item)
		{
			base.Insert(index, item);

			item.ParentNode = parentNode;
			item.Drawable = Drawable;

			if (item.Tag != null)
				dictionary[item.Tag.GetHashCode()] = item;
		}

		public new void Add(T item)
		{
			base.Add(item);

			item.ParentNode = parentNode;
			item.Drawable = Drawable;

			if (item.Tag != null)
				dictionary[item.Tag.GetHashCode()] = item;
		}

		public new void AddRange(IEnumerable<T> items)
		{
			base.AddRange(items);

			foreach (var item in items)
			{
				item.ParentNode = parentNode;

				if (item.Tag != null)
					dictionary[item.Tag.GetHashCode()] = item;
			}
		}

		/// <summary>
		/// Parents are cleared while the items are still in the list, and OnClear fires only after
		/// the list and index are empty.
		/// </summary>
		public new void Clear()
		{
			ForEach(p => p.ParentNode = null);

			dictionary.Clear();

			base.Clear();

			OnClear?.Invoke();
		}

		/// <summary>
		/// Matches on hash code only, returning the last node added with that tag hash, or null for
		/// a null or unknown tag.
		/// </summary>
		public T FindByTagValue(object tag)
		{
			if (tag == null)
				return null;

			if (dictionary.TryGetValue(tag.GetHashCode(), out var node))
				return node;

			return null;
		}

		public new void Sort()
		{
			base.Sort();
		}
	}

	/// <summary>
	/// Tree control with an apply button drawn over the nodes; a click on the button raises
	/// ApplyButtonClick instead of reaching the tree.
	/// </summary>
	public sealed class Tree : AbstractTree<TreeNode>, IHaveNodes
	{
		public string NoDataMessage;
		public string NoDataComment;
		public Func<bool> ApplyButtonVisible;
		public Func<bool> NoDataVisible;

		private bool applyButtonHowered;
		private Action applyButtonClick;


		private Rectangle applyButtonRect;
		private const int buttonOutterRadius = 20;

		private string applyToolTipText;

		public bool AllowRenaming = false;
		public new bool AllowTranslateCmdKey = false;

        public Tree(INativeWindow window) : base(window)
		{
			// The root collection has no parent node, so top-level nodes report a null ParentNode;
			// nodes added through Add or Insert get this tree as their drawing target.
			_nodes = new NodesCollection<TreeNode>(null) { Drawable = this };
			PaddingTop = 10;
			CallAfterCreated();

			// Default rule, replaceable through the public field: the button shows only in
			// multi-selection mode with at least one node selected.
			ApplyButtonVisible = () => { 
				if (SelectionType != TreeSelectionMode.Multi)
					return false;
				if (SelectedNodes.Count == 0)
					return false;
				return true;
			};
		}


		public override void Localize()
		{
			base.Localize();

			applyToolTipText = loc._("Apply", null, CloudTexts.Apply);
		}

		protected override bool IsDisableNavigationKey()
		{
			if (IsRenamingNow)
				return true;

		   return false;
		}

		public NodesCollection<TreeNode> Nodes { get => _nodes; }

		/// <summary>
		/// The no-data text goes under the nodes and the apply button is drawn last so it stays on
		/// top; nothing is drawn while SuspendDrawing is set.
		/// </summary>
		protected override void DrawBitmap(Graphics gr)
		{
			if (SuspendDrawing)
				return;

			gr.Clear(BackColor);

			if (NoDataVisible != null && NoDataVisible())
			{
				DrawNoData(gr, NoDataMessage, NoDataComment);
			}

			base.DrawBitmap(gr);

			DrawApplyButton(gr);
		}

		void DrawApplyButton(Graphics gr)
		{
			if (!ApplyButtonVisible())
				return;
			// The smoothing mode is saved and restored so that antialiasing for the circle does
			// not carry over to later drawing on this Graphics.
			var sm = gr.SmoothingMode;

			gr.SmoothingMode = global::System.Drawing.Drawing2D.SmoothingMode.AntiAlias;
			var circleColor = ApplyButtonHowered ? new SolidBrush(Application.Instance.Themes.SelectedTheme.AccentHoverColor) : new SolidBrush(Application.Instance.Themes.SelectedTheme.AccentColor);
			gr.FillEllipse(circleColor, applyButtonRect);
			var textColor = new SolidBrush(Color.White);
			gr.DrawString(CloudGlyphs.CheckCircle, Resources.Fonts.IconsFont18, textColor, applyButtonRect.X + 5, applyButtonRect.Y + 9);
			gr.SmoothingMode = sm;
		}

		public bool ApplyButtonHowered
		{
			get => applyButtonHowered; 
			// Redraws only when the hover state changes, so ordinary mouse moves do not repaint.
			set { 
				if(value != applyButtonHowered)
				{
					applyButtonHowered = value;
					RedrawBuffer();
				}
			}
		}
		public event Action ApplyButtonClick
		{
			add => applyButtonClick += value;
			remove => applyButtonClick -= value;
		}

		/// <summary>
		/// Circular hit test around the button centre with a radius of 20. For a square at
		/// (250,150) with size 40 the centre is (270,170), so the point (252,152) is about 25.5
		/// away and misses, although it lies inside the rectangle.
		/// </summary>
		bool IsCursorOnApply(Point point)
		{
			if (!ApplyButtonVisible() )
				return false;
			var ip = new Point(applyButtonRect.X + applyButtonRect.Width / 2, applyButtonRect.Y + applyButtonRect.Height / 2);
			var radius = Math.Sqrt(Math.Pow(point.X - ip.X, 2) + Math.Pow(point.Y - ip.Y, 2));
			return radius <= buttonOutterRadius;
		}
		protected override void OnMouseMove(BusinessLayer.Native.NativeMouseEventArgs e)
		{
			base.OnMouseMove(e);

			ApplyButtonHowered = IsCursorOnApply(e.Location);
			// The tooltip uses the full rectangle while hover uses the circle, so the square's
			// corners show the tooltip without highlighting the button.
			if (applyButtonRect.Contains(e.Location))
				SetToolTip(applyToolTipText);
		}


		protected override void OnMouseDown(BusinessLayer.Native.NativeMouseEventArgs e)
		{
			// Returning early keeps the tree's own mouse-down handling from running for button
			// clicks.
			if (IsCursorOnApply(e.Location))
			{
				applyButtonClick?.Invoke();
				return;
			}
			base.OnMouseDown(e);
		}

		public override void OnResize()
		{
			base.OnResize();

			var itemSize = 40;
			// Places a 40-pixel square 10 pixels in from the right and bottom edges; for a 300 by
			// 200 control it becomes (250,150,40,40).
			applyButtonRect = new Rectangle(width - 10 - itemSize, height - 10  - itemSize, itemSize, itemSize);
		}

		#region Renaming
		public bool IsRenamingNow => false;
		public event TreeRenameNodeHandler OnRenameNode;
		
		public void RenameNode(TreeNode node)
		{
		}

		private void onRenameNodeHandler(object sender, EventArgs e)
		{
		}

		private void SelectRenameBox(bool selectAll)
		{
		}
		#endregion
	}

	public class TreeDragDropEvents : EventArgs
	{
		public TreeNode Node;
		public TreeNode DragNode;
		public int Index;
		public bool Cancel;
		public List<TreeNode> OldParentList;
		public List<TreeNode> NewParentList;
	}

	public partial class TreeNode : IHaveNodes, IComparable
	{
		static global::System.Drawing.Text.PrivateFontCollection iconFont;
		
		private TreeNode parentNode;
		public TreeNode ParentNode
		{
			get => parentNode;
			internal set => parentNode = value;
		}

		protected internal IDrawable Drawable
		{
			get => Nodes.Drawable;
			internal set => Nodes.Drawable = value;
		}
		
		internal NodesCollection<TreeNode> list;
		public NodesCollection<TreeNode> Nodes => list;

		public object Tag;
		public string Command;
		public bool Collapsed;
		public bool Selected;
		public Image Image;
		public Image Image_checked;
		public Image ImageExpanded;
		public bool CheckBoxVisible;
		internal bool escapedName;
		internal int width;
		internal int width_total;
		
		public CheckState CheckState;
		/// <summary>
		/// Only CheckState.Checked reads as true, and assigning false sets Unchecked.
		/// </summary>
		public bool Checked { get => CheckState == CheckState.Checked; set => CheckState = value ? CheckState.Checked : CheckState.Unchecked; }
		public bool HasChildNodes { get => list.Count > 0; }
		public Font Font;
		internal SolidBrush brush;
		public string Name;
		internal bool expanded;
		public string NodeId;
		internal int level;
		public string SymbolDescription;
		public bool DrawInstrumentsCount;
		public bool DrawSymbolsDescription;

		internal bool haschilds;
		internal Rectangle rect;
		internal Rectangle rectInstrumentsCount;
		internal Rectangle rectInstrumentsCheckBox;
		internal Rectangle rectComment;


		private Brush fontImageBrush;
		public Brush FontImageBrush { get => fontImageBrush; set => fontImageBrush = value; }

		private Font fontImageFont;
		public Font FontImageFont { get => fontImageFont; set => fontImageFont = value; }

		private string fontImageGlyph;
		public string FontImageGlyph { get => fontImageGlyph; set => fontImageGlyph = value; }

		private string text;
		public virtual string Text { get => text; set => text = value; }

		public bool Visible = true;

		public TreeNode(string text = null)
		{
			list = new NodesCollection<TreeNode>(this);
			Text = text;
			Font = Resources.Fonts.UbuntuRegular9;
		}

		public override string ToString()
		{
			return Text;
		}

		public Rectangle TextRectangle;
		public Rectangle InstrumentsCountRectangle;
		public Rectangle InstrumentDescriptionRect;

		public string ToolTipText;
		public int SortIndex = 0;

		/// <summary>
		/// A node with null or empty text always sorts first, even against another empty node.
		/// Otherwise SortIndex decides first; a non-TreeNode argument yields 1 there, because
		/// int.CompareTo treats null as smallest. Ties go to CompareNumericNumbers, then to
		/// culture-sensitive text comparison.
		/// </summary>
		public virtual int CompareTo(object? obj)
		{
			if (string.IsNullOrEmpty(Text))
				return -1;

			var sort = SortIndex.CompareTo((obj as TreeNode)?.SortIndex);
			if (sort != 0)
				return sort;

			var otherText = (obj as TreeNode)?.Text;

			var sortNumericNumbers = CompareNumericNumbers(Text, otherText);
			if (sortNumericNumbers != 0)
				return sortNumericNumbers;

			return Text.CompareTo((obj as TreeNode)?.Text);
		}


		/// <summary>
		/// Acts only when both strings contain a number. It compares the first run of non-digit
		/// characters, trimmed, and then the first number parsed as a double. For "EUR 10" and "EUR
		/// 9" both prefixes are "EUR" and 10 exceeds 9, so "EUR 9" sorts first, unlike plain text
		/// order. It returns 0 to defer to CompareTo.
		/// </summary>
		static int CompareNumericNumbers (string numberString1, string numberString2)
		{
			if (numberString1 == null || numberString2 == null)
				return 0;

			// Matches a number such as 10 or 1.25; swapping d for D gives the first non-digit run,
			// which for "10 lots" is " lots".
			string pattern = @"\d+\.?\d*";

			var numberMatch1 = Regex.Match(numberString1, pattern);
			var numberMatch2 = Regex.Match(numberString2, pattern);

			if (numberMatch1.Success && numberMatch2.Success)
			{
				var stringWithoutValued1Value = Regex.Match(numberString1, pattern.Replace("d", "D")).Value.Trim();
				var stringWithoutValued2Value = Regex.Match(numberString2, pattern.Replace("d", "D")).Value.Trim();

				var resultWithoutNumber = stringWithoutValued1Value.CompareTo(stringWithoutValued2Value);
				if (resultWithoutNumber != 0)
					return resultWithoutNumber;

				var numericValue1 = Double.Parse(numberMatch1.Value);
				var numericValue2 = Double.Parse(numberMatch2.Value);

				var resultWithNumber = numericValue1.CompareTo(numericValue2);
				if(resultWithNumber != 0)
					return resultWithNumber;
			}

			return 0;
		}
	}

	/// <summary>
	/// Orders nodes by culture-sensitive comparison of ToString(), which returns Text; the same
	/// instance compares equal without a text check.
	/// </summary>
	public class TreeNodeComparer : IComparer<TreeNode>
	{
		public int Compare(TreeNode? A, TreeNode B)
		{
			if (A == B)
				return 0;
			return string.Compare(A.ToString(), B.ToString());
		}
	}
}
