/*
 * Sets up a Fibonacci phi channel drawing that is anchored by three points and carries seven level
 * values. The Settings getter starts from the base list and adds ray extension toggles, line
 * style, font, a font/billet colour pair, a display variant selector and a billet position
 * selector. The setter first hands the whole list to the base, then reads back each item it can
 * find by name. Any field whose item is absent keeps its current value, so the getter and the
 * setter must use the same keys.
 */
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Utils;

namespace TradingPlatform.PresentationLayer.Renderers.Chart;

/// <summary>
/// Represents tool for drawing fibonacci Phi channel chart element.
/// </summary>
public class FibonacciPhiChannelDataCacheTool : BaseFibonacciDataCacheTool
{
    /// <summary>
    /// Returns the type of the Fibonacci Phi channel tool.
    /// </summary>
    public override DrawingType Type => DrawingType.FibonacciPhiChannel;
    /// <summary>
    /// Displayed format data levels with only value with discription or only percentage calculations.
    /// </summary>
    public DataDisplayVariants displayVariants = DataDisplayVariants.Percent;

    /// <summary>
    /// Initializes a new instance of the <see cref="FibonacciPhiChannelDataCacheTool"/> class.
    /// </summary>
    public FibonacciPhiChannelDataCacheTool()
    {
        // The point count matches MinPointsCount and MaxPointsCount, so the channel always has
        // exactly three anchors.
        InitPoints(3);
    }

    /// <summary>
    /// Initializes a block of properties related to chart drawing.
    /// </summary>
    protected override void InitBlock()
    {
        base.InitBlock();

        // This runs after base.InitBlock, so these seven levels are set once the base block is
        // ready; they are passed in ascending order.
        InitFibLines(new[] { 0, 0.61, 1, 1.61, 2.61, 4.23, 6.85 });
    }

    /// <summary>
    /// Gets number of points.
    /// </summary>
    public override int MaxPointsCount => 3;

    /// <summary>
    /// Gets number of points.
    /// </summary>
    public override int MinPointsCount => 3;

	/// <summary>
	/// Returns the setting items for fibonacci phi channel.
	/// </summary>
	public override IList<SettingItem> Settings
	{
		get
		{
			IList<SettingItem> items = base.Settings;

			var enumValues = new List<SelectItem>
			{
				new SelectItem(loc._(DataDisplayVariants.None.GetDescription()), (int)DataDisplayVariants.None),
				new SelectItem(loc._(DataDisplayVariants.Percent.GetDescription()), (int)DataDisplayVariants.Percent),
			};

			// Font, colour pair and billet position are linked to displayVariants through this
			// relation, which holds the Percent item.
			var relationEnability = new SettingItemRelationEnability(nameof(displayVariants), new object[]
			{
					enumValues.First(x => (int)x.Value == (int)DataDisplayVariants.Percent)
			});

			// The ray type is split into two checkboxes: DoubleRay checks both, LeftRay checks
			// only extend_left, and RightRay checks only extend_right.
			items.Add(new SettingItemBoolean("extend_left", RayType == DrawingRayType.LeftRay || RayType == DrawingRayType.DoubleRay, 2) { Text = loc._("extend_left") });
			items.Add(new SettingItemBoolean("extend_right", RayType == DrawingRayType.RightRay || RayType == DrawingRayType.DoubleRay, 3) { Text = loc._("extend_right") });
			// Checkbox, colour and numeric are all turned off, so only the line style is exposed
			// and read back by the setter.
			items.Add(new SettingItemLineOptions("LineStyle", new LineOptions() { WithCheckBox = false, WithColor = false, WithNumeric = false, LineStyle = StyleRay }, 5)
			{ Text = loc._("LineStyle") });

			items.Add(new SettingItemFont(nameof(Font), Font, 32) { Text = loc._(nameof(Font)), Relation = relationEnability });
			items.Add(new SettingItemPairColor(nameof(FontColor), new PairColor(FontColor, BilletColor, loc._(nameof(FontColor)), loc._(nameof(BilletColor))), 33) { Text = loc._(nameof(FontColor) + "_" + nameof(BilletColor)), Relation = relationEnability });

			// GetItemByValue preselects the entry whose value equals the current displayVariants.
			items.Add(new SettingItemSelectorLocalized(nameof(displayVariants), enumValues.GetItemByValue((int)displayVariants), enumValues, 6) { Text = loc._(nameof(displayVariants)) });
			var billetLocationChoises = new List<SelectItem> {
				new SelectItem(loc._(DrawingBilletPosition.FixedLeft.GetDescription()), (int)DrawingBilletPosition.FixedLeft),
				new SelectItem(loc._(DrawingBilletPosition.FixedRight.GetDescription()), (int)DrawingBilletPosition.FixedRight),
				new SelectItem(loc._(DrawingBilletPosition.FloatingLeft.GetDescription()), (int)DrawingBilletPosition.FloatingLeft),
				new SelectItem(loc._(DrawingBilletPosition.FloatingRight.GetDescription()), (int)DrawingBilletPosition.FloatingRight)
			};
			items.Add(new SettingItemSelectorLocalized(nameof(BilletPosition), billetLocationChoises.GetItemByValue((int)BilletPosition), billetLocationChoises, 31) { Text = loc._(nameof(BilletPosition)), Relation = relationEnability });

			return items;
		}
		set
		{
			base.Settings = value;

			var settings = new SettingsHolder(value);

			if (settings.TryGetValue("LineStyle", out var setting))
			{
				this.StyleRay = ((LineOptions)setting.Value).LineStyle;
			}

			if (settings.TryGetValue(nameof(Font), out setting))
			{
				Font = (Font)setting.Value;
			}

			// The ray type is rebuilt from the incoming list, and the current RayType is passed in
			// alongside it.
			RayType = DataCacheTool.GetRayType(value, RayType);

			if (settings.TryGetValue(nameof(displayVariants), out setting))
			{
				this.displayVariants = (DataDisplayVariants)((SelectItem)setting.Value).Value;
			}
			if (settings.TryGetValue(nameof(FontColor), out setting))
			{
				// Color1 and Color2 unpack in the same order the getter packed FontColor and
				// BilletColor.
				var colors = (PairColor)setting.Value;
				FontColor = colors.Color1;
				BilletColor = colors.Color2;
			}
			if (settings.TryGetValue(nameof(BilletPosition), out setting))
			{
				// The selected item's integer value is cast back to the billet position enum.
				BilletPosition = (DrawingBilletPosition)((SelectItem)setting.Value).Value;
			}
		}
	}


}
