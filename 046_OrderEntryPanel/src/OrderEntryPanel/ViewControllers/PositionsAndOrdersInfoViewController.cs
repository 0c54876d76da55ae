/*
 * Renders a position, P&L and order-quantity summary into HTML elements whose ids all derive from
 * the controller's element id. Each bindable property caches its value and pushes one HTML update:
 * text setters also rebuild a combined tooltip on the container, color setters set a style, and
 * the visibility flags toggle a "none" class. Font or alignment changes restyle the five child
 * elements at once from the current font, alignment and colors. BindContext binds every key and
 * applies its current value so the markup reflects the bound context from the start.
 */
using System.Drawing;
using System.Globalization;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

// ReSharper disable CheckNamespace
namespace OrderEntryPanel.ViewControllers;

internal class PositionsAndOrdersInfoViewController : ViewController
{
	/// <summary>
	/// Label is not bindable here; it writes to LabelId only when the text changes.
	/// </summary>
	public string Label
	{
		get => this.label;
		set
		{
			if (this.label == value) return;
			this.label = value;
			this.BindedObject.UpdateHtml(this.LabelId, HtmlAction.SetText, this.label);
		}
	}

	[Bindable("showPositions")]
	public bool PositionInfoVisible
	{
		get => this.positionInfoVisible;
		// Unlike the text setters there is no equality check, so every set re-sends the class
		// change; false adds the "none" class, true removes it.
		set
		{
			this.positionInfoVisible = value;
			this.BindedObject.UpdateHtml(this.positionId, this.positionInfoVisible ? HtmlAction.RemoveClass : HtmlAction.AddClass, "none");
		}
	}

	[Bindable("pnlVisible")]
	public bool PnlVisible
	{
		get => this.pnlVisible;
		set
		{
			this.pnlVisible = value;
			this.BindedObject.UpdateHtml(this.pnlId, this.pnlVisible ? HtmlAction.RemoveClass : HtmlAction.AddClass, "none");
		}
	}

	[Bindable("showOrders")]
	public bool OrdersVisible
	{
		get => this.ordersVisible;
		set
		{
			this.ordersVisible = value;
			this.BindedObject.UpdateHtml(this.orderContainerId, this.ordersVisible ? HtmlAction.RemoveClass : HtmlAction.AddClass, "none");
		}
	}

	[Bindable("positionInfo")]
	public string PositionInfo
	{
		get => this.positionInfo;
		set
		{
			// Equal values are skipped so the tooltip is rebuilt only on a real change.
			if (this.positionInfo == value) return;

			this.positionInfo = value;
			this.BindedObject.UpdateHtml(this.positionId, HtmlAction.SetText, this.PositionInfo);
			this.UpdateTooltip();
		}
	}

	[Bindable("pnlValue")]
	public string Pnl
	{
		get => this.pnl;
		set
		{
			if (this.pnl == value) return;

			this.pnl = value;
			this.BindedObject.UpdateHtml(this.pnlId, HtmlAction.SetText, this.pnl);
			this.UpdateTooltip();
		}
	}

	[Bindable("buyOrderQuantity")]
	public string BuyOrderQuantity
	{
		get => this.buyOrderQuantity;
		set
		{
			if (this.buyOrderQuantity == value) return;

			this.buyOrderQuantity = value;
			this.BindedObject.UpdateHtml(this.buyOrderId, HtmlAction.SetText, this.buyOrderQuantity);
			this.UpdateTooltip();
		}
	}

	[Bindable("sellOrderQuantity")]
	public string SellOrderQuantity
	{
		get => this.sellOrderQuantity;
		set
		{
			if (this.sellOrderQuantity == value) return;

			this.sellOrderQuantity = value;
			this.BindedObject.UpdateHtml(this.sellOrderId, HtmlAction.SetText, this.sellOrderQuantity);
			this.UpdateTooltip();
		}
	}
	
	[Bindable("font")]
	public Font Font
	{
		get => this.font;
		set
		{
			if (this.font == value) return;

			this.font = value;
			// Either a font or an alignment change restyles every child element through
			// UpdateAlignmentAndFont.
			this.UpdateAlignmentAndFont();
		}
	}

	[Bindable("alignment")]
	public NativeAlignment Alignment
	{
		get => this.alignment;
		set
		{
			if (this.alignment == value) return;
			
			this.alignment = value;
			this.UpdateAlignmentAndFont();
		}
	}

	[Bindable("backgroundColor")]
	public Color BackgroundColor
	{
		get => this.backgroundColor;
		set
		{
			if (this.backgroundColor == value) return;
			
			this.backgroundColor = value;
			// The background goes to the container through SetCss, while the element colors below
			// use SetStyle on their own elements.
			this.BindedObject.UpdateHtml(this.containerId, HtmlAction.SetCss, PositionsAndOrdersInfoViewController.ColorToRGBA(this.backgroundColor));
		}
	}

	[Bindable("positionColor")]
	public Color PositionColor
	{
		get => this.positionColor;
		set
		{
			if (this.positionColor == value) return;
			
			this.positionColor = value;
			this.BindedObject.UpdateHtml(this.positionId, HtmlAction.SetStyle, PositionsAndOrdersInfoViewController.ColorToRGBA(this.positionColor));
		}
	}

	[Bindable("pnlColor")]
	public Color PnlColor
	{
		get => this.pnlColor;
		set
		{
			if (this.pnlColor == value) return;
			
			this.pnlColor = value;
			this.BindedObject.UpdateHtml(this.pnlId, HtmlAction.SetStyle, PositionsAndOrdersInfoViewController.ColorToRGBA(this.pnlColor));
		}
	}

	[Bindable("buyOrderColor")]
	public Color BuyOrderColor
	{
		get => this.buyOrderColor;
		set
		{
			if (this.buyOrderColor == value) return;
			
			this.buyOrderColor = value;
			this.BindedObject.UpdateHtml(this.buyOrderId, HtmlAction.SetStyle, PositionsAndOrdersInfoViewController.ColorToRGBA(this.buyOrderColor));
		}
	}

	[Bindable("sellOrderCollor")]
	public Color SellOrderColor
	{
		get => this.sellOrderColor;
		set
		{
			if (this.sellOrderColor == value) return;
			
			this.sellOrderColor = value;
			this.BindedObject.UpdateHtml(this.sellOrderId, HtmlAction.SetStyle, PositionsAndOrdersInfoViewController.ColorToRGBA(this.sellOrderColor));
		}
	}
	
	private string label;
	private bool positionInfoVisible;
	private bool pnlVisible;
	private bool ordersVisible;
	private string positionInfo;
	private string pnl;
	private string buyOrderQuantity;
	private string sellOrderQuantity;
	private Font font;
	private NativeAlignment alignment;
	private Color backgroundColor;
	private Color positionColor;
	private Color pnlColor;
	private Color buyOrderColor;
	private Color sellOrderColor;

	private readonly string containerId;
	private readonly string positionId;
	private readonly string pnlId;
	private readonly string orderContainerId;
	private readonly string buyOrderId;
	private readonly string sellOrderId;
	
	/// <summary>
	/// With ElementId "info" the children are "info:container", "info:position:value",
	/// "info:pnl:value", "info:order:container", "info:buy_order:value" and
	/// "info:sell_order:value"; visibility uses the root id itself.
	/// </summary>
	public PositionsAndOrdersInfoViewController(IHtmlBindable bindedObject, string elementId) : base(bindedObject, elementId)
	{
		this.VisibilityElementId = this.ElementId;
		this.containerId = this.ElementId + ":container";
		this.positionId = this.ElementId + ":position:value";
		this.pnlId = this.ElementId + ":pnl:value";
		this.orderContainerId = this.ElementId + ":order:container";
		this.buyOrderId = this.ElementId + ":buy_order:value";
		this.sellOrderId = this.ElementId + ":sell_order:value";
	}
	
	/// <summary>
	/// Each Bind is followed by ApplyValue so the current value runs through the matching setter
	/// right away; font and alignment are applied before the colors, which then set their own
	/// element styles.
	/// </summary>
	protected override void BindContext()
	{
		base.BindContext();
		this.Bind("visible").ApplyValue();
		this.Bind("font").ApplyValue();
		this.Bind("alignment").ApplyValue();
		this.Bind("backgroundColor").ApplyValue();

		this.Bind("positionInfo").ApplyValue();
		this.Bind("positionColor").ApplyValue();
		this.Bind("showPositions").ApplyValue();
		
		this.Bind("pnlValue").ApplyValue();
		this.Bind("pnlColor").ApplyValue();
		this.Bind("pnlVisible").ApplyValue();

		this.Bind("buyOrderColor").ApplyValue();
		this.Bind("sellOrderCollor").ApplyValue();
		this.Bind("buyOrderQuantity").ApplyValue();
		this.Bind("sellOrderQuantity").ApplyValue();
		this.Bind("showOrders").ApplyValue();
	}
	
	/// <summary>
	/// Joins the non-empty parts with line breaks. With PositionInfo "2 @ 100", Pnl "15",
	/// BuyOrderQuantity "1" and no sell quantity, the lines are "2 @ 100", "P&amp;L: 15" and "B: 1
	/// "; with every part empty the tooltip text is an empty string.
	/// </summary>
	private void UpdateTooltip()
	{
		var text = string.Empty;

		if (!string.IsNullOrEmpty(this.PositionInfo))
		{
			text += this.PositionInfo;
		}

		if (!string.IsNullOrEmpty(this.Pnl))
		{
			if (!string.IsNullOrEmpty(text)) text += "\n";
			text += "P&L: " + this.Pnl;
		}

		// Buy and sell quantities share one line, so a single break precedes them.
		if (!string.IsNullOrEmpty(this.BuyOrderQuantity) || !string.IsNullOrEmpty(this.SellOrderQuantity))
		{
			if (!string.IsNullOrEmpty(text)) text += "\n";
			if (!string.IsNullOrEmpty(this.BuyOrderQuantity))
			{
				text += "B: " + this.BuyOrderQuantity + " ";
			}
			if (!string.IsNullOrEmpty(this.SellOrderQuantity))
			{
				text += "S: " + this.SellOrderQuantity;
			}
		}
		
		this.BindedObject.UpdateHtml(this.containerId, HtmlAction.UpdateTooltip, text);
	}

	/// <summary>
	/// Font and alignment strings are computed once and shared; the order container takes only
	/// alignment, and the buy and sell values are inline blocks that take font and color but no
	/// alignment of their own.
	/// </summary>
	private void UpdateAlignmentAndFont()
	{
		var cssFont = PositionsAndOrdersInfoViewController.FontToCSSFont(this.Font);
		var cssAlignment = PositionsAndOrdersInfoViewController.NativeAlignmentToCSSAlignment(this.Alignment);

		this.BindedObject.UpdateHtml(
			this.positionId, 
			HtmlAction.UpdateStyle, 
			cssFont + cssAlignment + PositionsAndOrdersInfoViewController.ColorToCSSColor(this.PositionColor));
		
		this.BindedObject.UpdateHtml(
			this.pnlId, 
			HtmlAction.UpdateStyle, 
			cssFont + cssAlignment + PositionsAndOrdersInfoViewController.ColorToCSSColor(this.PnlColor));
		
		this.BindedObject.UpdateHtml(
			this.orderContainerId, 
			HtmlAction.UpdateStyle, 
			cssAlignment);
	
		this.BindedObject.UpdateHtml(
			this.buyOrderId, 
			HtmlAction.UpdateStyle, 
			"display:inline-block; " + cssFont + PositionsAndOrdersInfoViewController.ColorToCSSColor(this.BuyOrderColor));
		
		this.BindedObject.UpdateHtml(
			this.sellOrderId, 
			HtmlAction.UpdateStyle, 
			"display:inline-block; " + cssFont + PositionsAndOrdersInfoViewController.ColorToCSSColor(this.SellOrderColor));
	}
	
	/// <summary>
	/// Alpha is scaled from 0–255 to 0–1 with invariant formatting, so opaque red gives
	/// "rgba(255,0,0,1)" and alpha 128 gives about 0.502 with a dot decimal.
	/// </summary>
	private static string ColorToRGBA(Color c) => $"rgba({c.R},{c.G},{c.B},{(c.A/255d).ToString(CultureInfo.InvariantCulture)})";
	
	private static string NativeAlignmentToCSSAlignment(NativeAlignment alignment)
	{
		// Any value other than Left, Center or Right falls back to center.
		var value = alignment switch
		{
			NativeAlignment.Left => "left",
			NativeAlignment.Center => "center",
			NativeAlignment.Right => "right",
			_ => "center"
		};
		return "text-align: " + value + "; ";
	}
	
	private static string FontToCSSFont(Font font)
	{
		// A null font adds no font rules. Arial, bold, size 10.5 gives font-family "Arial", weight
		// bold and "10.5px", with a dot decimal in any culture.
		if (font == null) return string.Empty;
		
		var bold = font.Bold ? "bold" : "normal";
		return $"font-family: \"{font.Name}\";" + 
		       $"font-weight: {bold};" + 
		       $"font-size: {font.Size.ToString(CultureInfo.InvariantCulture)}px; ";
	}

	private static string ColorToCSSColor(Color color)
	{
		// An empty color adds no color rule, so default Color values leave text color out of the
		// combined style.
		return color.IsEmpty ? string.Empty : "color: " + PositionsAndOrdersInfoViewController.ColorToRGBA(color) + "; ";
	}
}
