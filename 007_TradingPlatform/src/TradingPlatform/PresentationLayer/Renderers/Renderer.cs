/*
 * Base for controls that draw into a native control. The constructor hooks the control's resize
 * and theme events. ShowMainRendererMenu assembles the context menu and raises ContextMenuReady,
 * and Refresh hands the handle returned by Render to the control. DrawNoData centres a glyph, a
 * message and a comment, using brushes that exist only after OnThemeChanged has run.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer.Renderers
{
	public class Renderer : BindableEntity, IRenderer, IThemeChanged, IDisposable
	{
#pragma warning disable 67 
		public event Action<NativeContextMenu>? ContextMenuReady;
		public event Action<TableFilterMenu>? TableFilterMenuReady;
		public event Action<object[]>? OnDoDragDrop;
		public event Action? Resize;
#pragma warning restore 67

		public string NoDataGlyph { get; set; }

		private readonly Font font;
		private readonly Font font2;
		private readonly Font noDataFont;
		private Brush primaryBrush;
		private Brush primaryBrush2;
		private Brush secondaryBrush;

		private readonly NativeContextMenu mainContextMenu;
		public IList<NativeMenuItem> ContextMenuItems { get; }
		private readonly IEnumerable<NativeMenuItem> commonMenuItems;

		protected NativeContextMenu MainContextMenu => mainContextMenu;
		protected virtual IEnumerable<NativeMenuItem> CommonMenuItems => commonMenuItems;

		protected IRenderingNativeControl NativeControl { get; set; }
		public INativeLayout? Layout => NativeControl?.Layout;
		public Rectangle Bounds => NativeControl.Bounds;

		public bool Visible { get => NativeControl.Visible;
			set => NativeControl.Visible = value; }

		protected Renderer(IRenderingNativeControl renderingNativeControl)
		{
			NativeControl = renderingNativeControl;
			NativeControl.Resize += OnResize;
			NativeControl.OnThemeChangedEvent += OnThemeChanged;

			ContextMenuItems = new List<NativeMenuItem>();
			commonMenuItems = new List<NativeMenuItem>();

			mainContextMenu = new(Array.Empty<NativeMenuItem>());

			font = Resources.Fonts.UbuntuMedium18;
			font2 = Resources.Fonts.UbuntuMedium12;
			noDataFont = Resources.Fonts.NoDataFont72;
		}

		public bool Focus()
		{
			return NativeControl.Focus();
		}
		public Point PointToScreen(int x, int y)
		{
			return NativeControl.PointToScreen(x, y);
		}

		/// <summary>
		/// Two brushes take the secondary text colour, so in DrawNoData the glyph and comment share
		/// a colour and only the message uses the primary text colour.
		/// </summary>
		public virtual void OnThemeChanged()
		{
			primaryBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.SecondaryTextColor);
			primaryBrush2 = new SolidBrush(Application.Instance.Themes.SelectedTheme.PrimaryTextColor);
			secondaryBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.SecondaryTextColor);
		}

		public virtual void Dispose()
		{
		}

		/// <summary>
		/// Rebuilds the menu on every call. Custom items come first, followed by a separator only
		/// when any custom items exist, then the common items.
		/// </summary>
		protected void ShowMainRendererMenu(Point position)
		{
			if (mainContextMenu == null)
				return;

			mainContextMenu.Position = position;

			//main context menu
			mainContextMenu.Items.Clear();

			if (ContextMenuItems is not null && ContextMenuItems.Count > 0)
			{
				mainContextMenu.Items.AddRange(ContextMenuItems);
				mainContextMenu.Items.Add(new NativeMenuSeparator());
			}
			mainContextMenu.Items.AddRange(CommonMenuItems);
		    CallContextMenuReady(mainContextMenu);
		}
		
		/// <summary>
		/// Returns a zero handle by default; Refresh passes whatever an override returns straight
		/// to the native control.
		/// </summary>
		public virtual nint Render() => nint.Zero;

		protected void Refresh()
		{
			var handle = Render();

			NativeControl.RenderImage(handle);
		}

		/// <summary>
		/// Measures the message, then the comment, then the glyph, so the glyph is dropped first
		/// when space runs short. For a height of 300 with item heights 30, 20 and 100, the total
		/// is 150 and top is 75. The glyph sits at 75, the message at 175, and the comment is
		/// centred on 215.
		/// </summary>
		protected void DrawNoData(Graphics gr, string noDataMessage, string noDataComment)
		{
			float YOffset = 0;
			SizeF ms = Measure(gr, noDataMessage, font, ref YOffset);
			SizeF cs = Measure(gr, noDataComment, font2, ref YOffset);
			SizeF si = Measure(gr, NoDataGlyph, noDataFont, ref YOffset);

			float top = (Bounds.Height - YOffset) / 2;

			if (si != SizeF.Empty)
			{
				gr.DrawString(NoDataGlyph, noDataFont, primaryBrush, (Bounds.Width - si.Width) / 2, top);
				top += si.Height;
			}

			if (ms != SizeF.Empty)
			{
				gr.DrawString(noDataMessage, font, primaryBrush2, (Bounds.Width - ms.Width) / 2, top);
				top += ms.Height;
			}

			if (cs != SizeF.Empty)
				gr.DrawString(noDataComment, font2, secondaryBrush, Bounds.Width / 2f, top + cs.Height / 2, Chart.Utils.StringFormatCenterCenter);
		}

		/// <summary>
		/// Returns an empty size for null or empty text, or when this item would leave less than 10
		/// pixels spare; only accepted items add to yOffset.
		/// </summary>
		private SizeF Measure(Graphics gr, string text, Font textFont, ref float yOffset)
		{
			if (string.IsNullOrEmpty(text))
				return SizeF.Empty;

			SizeF size = gr.MeasureString(text, textFont);
			if (Bounds.Height < yOffset + size.Height + 10)
				return SizeF.Empty;

			yOffset += size.Height;
			return size;
		}

		protected void CallContextMenuReady(NativeContextMenu nativeContextMenu)
		{
			ContextMenuReady?.Invoke(nativeContextMenu);
		}

		public void CallFilterMenuReady(TableFilterMenu tableFilterMenu)
		{
			TableFilterMenuReady?.Invoke(tableFilterMenu);
		}

		protected void CallOnDoDragDrop(params object[] data)
		{
			OnDoDragDrop?.Invoke(data);
		}

		public virtual void OnResize()
		{
			Resize?.Invoke();
		}
	}
}
