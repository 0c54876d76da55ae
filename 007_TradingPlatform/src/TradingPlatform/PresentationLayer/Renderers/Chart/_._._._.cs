/*
 * Base class for buttons on the chart drawing-settings toolbar. Initialize must run first: it
 * fixes the 30-pixel size and captures the renderer and its active tool view. Draw sizes the
 * button from its icon or text, fills the background according to state, draws the glyph or text
 * and returns the rectangle it used. Subclasses override the virtual members to add state, actions
 * and settings.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
	using System.Collections.Generic;
	using System.Drawing;
	using TradingPlatform.BusinessLayer;
	using TradingPlatform.PresentationLayer.Plugins;
	using static TradingPlatform.PresentationLayer.Plugins.Resources;

	public abstract class ToolButton
	{
		#region Constants
		private const int ButtonSize = 30;
		#endregion Constants

		#region Properties

		/// <summary>
		/// Button order number
		/// </summary>
		public virtual int SortIndex 
		{ 
			get { return sortIndex; }
			 
			protected set { sortIndex = value; }
		}
		/// <summary>
		/// Group button order number
		/// </summary>
		public virtual int GroupButtonSortIndex 
		{ 
			get { return groupButtonSortIndex; }
			
			protected set { groupButtonSortIndex = value; }
		}

		public int Width
		{
			get { return width; }
			private set { width = value; }
		}

		public int Height
		{
			get { return height; }
			private set { height = value; }
		}

		protected virtual string DefaultImage
		{
			get { return defaultImage; }
			set { defaultImage = value; }
		}

		protected virtual string DefaultText
		{
			get { return defaultText; }
			set { defaultText = value; }
		}
		public string ToolTip
		{
			get { return toolTip; }
			private set { toolTip = value; }
		}

		protected virtual string TooltipKey { get => string.Empty; }

		protected ToolView ToolView
		{
			get { return toolView; }
			private set { toolView = value; }
		}
		#endregion Properties

		#region Private Fields

		private int sortIndex;
		private int groupButtonSortIndex;
		private int width;
		private int height;
		private string defaultImage;
		private string defaultText;
		private string toolTip;
		private ToolView toolView;
		#endregion Private Fields

		protected ChartDrawingSettingsToolbarRenderer Renderer;
		public virtual bool IsVisible => true;

		public virtual void ProcessAction()
		{
		}

		public virtual void Initialize(ChartDrawingSettingsToolbarRenderer renderer)
		{
			Width = ButtonSize;
			Height = ButtonSize;

			Renderer = renderer;
			// The tool view is captured once here, so the button keeps the tool that was active
			// when it was initialized.
			ToolView = Renderer.ActiveToolView;
		}

		public virtual void Update(IList<SettingItem> settings)
		{
		}

		public virtual Rectangle Draw(Graphics gr, Point location, bool isHovered)
		{
			// Width is recomputed on every draw: 30 for an icon button, otherwise the measured
			// text width truncated plus 5. For example, text measuring 42.7 gives a width of 47.
			// Height keeps the value set in Initialize.
			if (!string.IsNullOrEmpty(DefaultImage))
			{
				
				Width = ButtonSize;
			}
			else
			{
				var singleLabelSize = gr.MeasureString(DefaultText, Resources.Fonts.UbuntuMedium10);
				Width = (int)singleLabelSize.Width + 5;
			}
			var btRect = new Rectangle(location.X, location.Y, Width, Height);

			// A button whose state is on, or a drop-down whose menu is open, is treated as active.
			bool isStateButtonActive = this is IStateToolButton e1 && e1.State;
			bool isExpandedContextMenu = this is DropDownToolButton c1 && c1.IsContextMenuExpanded;

			SolidBrush bkBrush = null;
			// Active buttons get an AccentTextColor fill, hovered ones AccentHoverColor, and
			// others no fill; the active state takes precedence over hover.
			if (isStateButtonActive || isExpandedContextMenu)
			{
				bkBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.AccentTextColor);
			}
			else if (isHovered)
			{
				bkBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.AccentHoverColor);
			}

			if (bkBrush != null)
			{
				using (bkBrush)
				{
					gr.FillRectangle(bkBrush, btRect);
				}
			}

			// Active buttons draw their text in ActiveTextColor on the AccentTextColor fill,
			// inverting the colors used for inactive buttons.
			using (var fntBrush = new SolidBrush(isStateButtonActive || isExpandedContextMenu ? Application.Instance.Themes.SelectedTheme.ActiveTextColor : Application.Instance.Themes.SelectedTheme.AccentTextColor))
			{
				if (!string.IsNullOrEmpty(DefaultImage))
				{
					// The icon is a string drawn in the icon font, at the same 3-pixel right and
					// 7-pixel down offset used for text.
					gr.DrawString(DefaultImage, Resources.Fonts.IconsFont13, fntBrush, new PointF(btRect.Location.X + 3, btRect.Location.Y + 7));
				}
				else
				{
					gr.DrawString(DefaultText, Resources.Fonts.UbuntuMedium10, fntBrush, new PointF(btRect.Location.X + 3, btRect.Location.Y + 7));
				}

				return btRect;
			}
		}

		public virtual void ThemeChanged()
		{
		}

		public virtual void Localize()
		{
			// ToolTip stays null until this runs.
			ToolTip = loc._(TooltipKey, null, g.qf.낭낙());
		}
	}
}
