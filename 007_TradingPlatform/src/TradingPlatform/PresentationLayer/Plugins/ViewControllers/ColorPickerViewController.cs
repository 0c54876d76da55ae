/*
 * Shows a color swatch with a caption, a clear button and a label. Clicking the swatch image opens
 * the "ColorPicker" plugin with the current color, a callback and a point taken from Bounds; the
 * plugin reports back through OnChanged. Clicking the inner button resets Color to Color.Empty.
 * Each Color change repaints the swatch border as a CSS rgba() value and notifies listeners. The
 * inner button is initialized, populated and disposed along with this controller.
 */
using System;
using System.Drawing;
using System.Globalization;
using TradingPlatform.BusinessLayer.DataBinding;
namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers;
public class ColorPickerViewController : ViewController
{
	private string label;
	private string text;
	private Color color;
	private readonly string mainElementId;
	private readonly string valueId;
	private readonly string imageBorderId;
	private readonly string imageId;
	/// <summary>
	/// Fixes the decimal separator to a dot so the alpha in rgba() stays valid CSS under cultures
	/// that use a comma.
	/// </summary>
	private static readonly NumberFormatInfo EnglishRegionNumberFormatInfo;
	private ButtonViewController button;
	public string Label
	{
		get
		{
			return label;
		}
		set
		{
			if (label != value)
			{
				label = value;
				BindedObject.UpdateHtml(LabelId, HtmlAction.SetInnerHtml, label);
			}
		}
	}
	public string Text
	{
		get
		{
			return text;
		}
		set
		{
			if (text != value)
			{
				text = value;
				BindedObject.UpdateHtml(valueId, HtmlAction.SetInnerHtml, text);
			}
		}
	}
	[Bindable("color")]
	public Color Color
	{
		get
		{
			return color;
		}
		set
		{
			if (SetValue(ref color, value))
			{
				UpdateImageColor();
				OnValueChanged();
			}
		}
	}
	protected override string MainElementId => mainElementId;
	public ColorPickerViewController(IHtmlBindable bindedObject, string elementId)
		: base(bindedObject, elementId)
	{
		mainElementId = ElementId + "container";
		valueId = ElementId + "value";
		imageBorderId = ElementId + "imageBorder";
		imageId = ElementId + "image";
		button = new ButtonViewController(bindedObject, ElementId + "button");
	}
	static ColorPickerViewController()
	{
		EnglishRegionNumberFormatInfo = new NumberFormatInfo();
		EnglishRegionNumberFormatInfo.NumberDecimalSeparator = ".";
	}
	protected override void OnInitialize()
	{
		base.OnInitialize();
		button.Initialize();
	}
	protected override void OnPopulate()
	{
		base.OnPopulate();
		button.Populate();
		// Populate resets the caption to this fixed text whatever Color currently is.
		Text = "Not selected";
		UpdateImageColor();
	}
	protected override void SubscribeEvents()
	{
		button.Click += OnClick;
		BindedObject.AddEventHandler(imageId, "click", OnClick, true);
	}
	protected override void UnsubscribeEvents()
	{
		button.Click -= OnClick;
		BindedObject.RemoveEventHandler(imageId, "click", OnClick);
	}
	protected override void UpdateEnability()
	{
		BindedObject.UpdateHtml(MainElementId, Enabled ? HtmlAction.RemoveClass : HtmlAction.AddClass, "disabled");
	}
	/// <summary>
	/// Button clicks land here. When enabled, the color is cleared to Color.Empty, which the swatch
	/// shows as rgba(0,0,0,0).
	/// </summary>
	private void OnClick(object sender, EventArgs e)
	{
		if (Enabled)
		{
			Color = Color.Empty;
		}
	}
	private void OnClick(string id, object obj)
	{
		if (!Enabled)
		{
			return;
		}
		Rectangle bounds = Bounds;
		PluginParameters value = new PluginParameters().Add("ColorPickerPlugin", OwnerPlugin).Add("Color", Color).Add("OnChangedAction", (Action<Color>)OnChanged)
			.Add("Bounds", new Point(bounds.Right - 31, bounds.Top - 7));
		Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
		{
			Name = "ColorPicker",
			Parameters = value
		});
	}
	private void OnChanged(Color color)
	{
		Color = color;
	}
	private void UpdateImageColor()
	{
		// Alpha is scaled from 0–255 to 0–1: A = 255 gives 1, so opaque red becomes
		// rgba(255,0,0,1).
		BindedObject.UpdateHtml(imageBorderId, HtmlAction.SetBackroundColor, $"rgba({Color.R},{Color.G},{Color.B},{((decimal)Color.A / 255m).ToString(EnglishRegionNumberFormatInfo)})");
	}
	public override void Dispose()
	{
		button.Dispose();
		base.Dispose();
	}
}
