using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
	/// <summary>
	/// Provides base class for chart scale renderers
	/// </summary>
	public class ChartBaseScaleRenderer : ChartBaseRenderer
	{
		/// <summary>
		/// Renderer style settings
		/// </summary>
		private ChartBaseScaleRendererSettings settings;

		/// <summary>
		/// Renderer's orintation
		/// </summary>
		public ChartBaseScaleRendererOrientation Orientation;

		/// <summary>
		/// Initializes a new instance of the <see cref="ChartBaseScaleRenderer"/> class.
		/// </summary>
		/// <param name="settings">Renderer's settings</param>
		public ChartBaseScaleRenderer(ChartBaseScaleRendererSettings settings)
		{
			this.settings = settings;
		}

		/// <inheritdoc />
		public override IList<SettingItem> Settings
		{
			get { return new List<SettingItem>(); }
			set
			{

			}
		}

	}

	/// <summary>
	/// Scale renderers settings
	/// </summary>
	public class ChartBaseScaleRendererSettings : ICustomizable
	{
		/// <summary>
		/// The pen created below starts at width 1, which matches this default.
		/// </summary>
		int scaleGridWidth = 1;
		LineStyle scaleGridStyle;

		NativeAlignment scaleTextAlignment;

		/// <summary>
		/// Scale grid color
		/// </summary>
		public Color ScaleGridColor
		{
			get
			{
				return scaleGridColor;
			}
			set
			{
				scaleGridColor = value;
				// Colour and width setters update the shared pen in place, so every user of
				// scaleGridPen sees the change at once.
				this.scaleGridPen.Color = value;
			}
		}

		/// <summary>
		/// Scale grid width
		/// </summary>
		public int ScaleGridWidth
		{
			get
			{
				return scaleGridWidth;
			}
			set
			{
				scaleGridWidth = value;
				this.scaleGridPen.Width = scaleGridWidth;
			}
		}

		/// <summary>
		/// Scale grid style
		/// </summary>
		public LineStyle ScaleGridStyle
		{
			get
			{
				return scaleGridStyle;
			}
			set
			{
				this.scaleGridStyle = value;
				// The pen may be replaced here, so callers should read scaleGridPen after each
				// style change and should not keep an old reference.
				this.scaleGridPen = Utils.ProcessPen(this.scaleGridPen, value);
			}
		}
		/// <summary>
		/// Scale grid color
		/// </summary>
		protected Color scaleGridColor = TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.MiddleBackColor;
		/// <summary>
		/// Scale grid pen - gives comfortable using graphic objects
		/// </summary>
		public Pen scaleGridPen = Utils.ProcessPen(new Pen(TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.MiddleBackColor), LineStyle.Dot);
		/// <summary>
		/// Flag of scale grid visibility
		/// </summary>
		public bool ScaleGridVisibility = true;

		/// <summary>
		/// Scale axis color
		/// </summary>
		protected Color scaleAxisColor = Color.DimGray;
		/// <summary>
		/// Scale axis pen - gives comfortable using graphic objects
		/// </summary>
		public Pen scaleAxisPen = new Pen(Color.DimGray);

		/// <summary>
		/// Scale back color
		/// </summary>
		protected Color scaleBackColor = Color.White;
		/// <summary>
		/// Scale axis brush - is using to fill the scale
		/// </summary>
		public SolidBrush scaleBackBrush = new SolidBrush(Color.White);

		/// <summary>
		/// Scale text color
		/// </summary>
		protected Color scaleTextColor = Color.Black;
		/// <summary>
		/// Scale text brush - is using to display text
		/// </summary>
		public SolidBrush scaleTextBrush = new SolidBrush(Color.Black);

		/// <summary>
		/// Font is used for displaing text values on scale
		/// </summary>
		public Font PlateFont = new Font("Arial", 10, GraphicsUnit.Pixel);
		/// <summary>
		/// Font is used for displaing text currenc in the current scale's bar
		/// </summary>
		private Font boldScalerFont = new Font("Arial", 10, FontStyle.Bold, GraphicsUnit.Pixel);
		/// <summary>
		/// Font is used for displaing text values on scale
		/// </summary>
		private Font scaleFont = new Font("Arial", 10, GraphicsUnit.Pixel);
		/// <summary>
		/// Settings constructor
		/// </summary>
		public ChartBaseScaleRendererSettings()
		{
			// Setting the style through the property, not the field, rebuilds the pen so its style
			// matches.
			this.ScaleGridStyle = LineStyle.Solid;
			this.ScaleTextAlignment = NativeAlignment.Right;
		}

		/// <summary>
		/// Scale axis color
		/// </summary>
		public Color ScaleAxisColor
		{
			get
			{
				return scaleAxisColor;
			}
			set
			{
				scaleAxisColor = value;
				this.scaleAxisPen.Color = value;
			}
		}

		/// <summary>
		/// Scale back color
		/// </summary>
		public Color ScaleBackColor
		{
			get
			{
				return scaleBackColor;
			}
			set
			{
				scaleBackColor = value;
				this.scaleBackBrush.Color = value;
			}
		}

		/// <summary>
		/// Scale text color
		/// </summary>
		public Color ScaleTextColor
		{
			get
			{
				return scaleTextColor;
			}
			set
			{
				scaleTextColor = value;
				this.scaleTextBrush.Color = value;
			}
		}

		/// <summary>
		/// Scale text alignment
		/// </summary>
		public NativeAlignment ScaleTextAlignment
		{
			get
			{
				return scaleTextAlignment;
			}
			set
			{
				scaleTextAlignment = value;
			}
		}

		/// <summary>
		/// Font currently scaled on bar for displaying text
		/// </summary>
		public Font BoldScaleFont
		{
			get { return boldScalerFont; }
			private set { boldScalerFont = value; }
		}

		/// <summary>
		/// Font is used for displaing text values
		/// </summary>
		public Font ScaleFont
		{
			get { return scaleFont; }
			set
			{
				scaleFont = value;
				this.PlateFont = value;
				// BoldScaleFont is derived from every new ScaleFont. PlateFont shares the same
				// instance as ScaleFont.
				BoldScaleFont = new Font(value, FontStyle.Bold);
			}
		}

		/// <summary>
		/// Theme change event
		/// </summary>
		public virtual void ThemeChanged(bool applyToTable)
		{
			// Theme colours are reapplied only when Utils.ResetLayouts is set; otherwise
			// user-chosen colours are kept. The grid colour is not in ScaleGridColor.
			if (Utils.ResetLayouts)
			{
				this.ScaleAxisColor = TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.MiddleBackColor;
				this.ScaleBackColor = TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.SecondaryBackColor;
				this.ScaleTextColor = TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.SecondaryTextColor;

				this.ScaleGridColor = TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.MiddleBackColor;
			}
		}

		/// <summary>
		/// Gets or sets the list of the settings
		/// </summary>
		public virtual IList<SettingItem> Settings
		{
			get
			{
				return new List<SettingItem>();
			}
			set
			{

			}
		}
	}
}
