using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;

namespace TradingPlatform.PresentationLayer.Renderers.Chart;

/// <summary>
/// Represents tool for drawing fibonacci fans chart element.
/// </summary>
public class FibonacciFansDataCacheTool : BaseFibonacciDataCacheTool
{
    /// <summary>
    /// Returns the type of the Fibonacci fans tool.
    /// </summary>
    public override DrawingType Type => DrawingType.FibonacciFans;
    
    /// <summary>
    /// Displayed format data levels with percent or without it.
    /// </summary>
    public DataFormat dataFormat = DataFormat.Percent;
    
    /// <summary>
    /// Initializes a new instance of the <see cref="FibonacciFansDataCacheTool"/> class.
    /// </summary>
    public FibonacciFansDataCacheTool()
    {
        // Fans are drawn from exactly two anchor points.
        InitPoints(2);
    }

    /// <summary>
    /// Initializes a block of properties related to chart drawing.
    /// </summary>
    protected override void InitBlock()
    {
        base.InitBlock();

        // Default fan levels are percentages between the two anchors.
        InitFibLines(new[] { 38.2, 50, 61.8 });
    }

    /// <summary>
    /// Gets number of points.
    /// </summary>
    public override int MaxPointsCount => 2;

    
    /// <summary>
    /// Gets number of points.
    /// </summary>
    public override int MinPointsCount => 2;

	/// <summary>
	/// Returns the setting items for fibonacci fans.
	/// </summary>
	public override IList<SettingItem> Settings
	{
		get
		{
			IList<SettingItem> items = base.Settings;

			var enumValues = new List<SelectItem>
			{
				new SelectItem(loc._(DataFormat.None.GetDescription()), (int)DataFormat.None),
				new SelectItem(loc._(DataFormat.Percent.GetDescription()), (int)DataFormat.Percent),
			};

			// Font and colour items are enabled only while dataFormat is Percent.
			var relationEnability = new SettingItemRelationEnability(nameof(dataFormat), new object[]
			{
				enumValues.First(x => (int)x.Value == (int)DataFormat.Percent)
			});

			items.Add(new SettingItemFont(nameof(Font), Font, 31) { Text = loc._(nameof(Font)), Relation = relationEnability });
			items.Add(new SettingItemPairColor(nameof(FontColor), new PairColor(FontColor, BilletColor, loc._(nameof(FontColor)), loc._(nameof(BilletColor))), 32) { Text = loc._(nameof(FontColor) + "_" + nameof(BilletColor)), Relation = relationEnability });
			// Order 29 places the format selector before the font (31) and colour (32) items.
			items.Add(new SettingItemSelectorLocalized(nameof(dataFormat), enumValues.GetItemByValue((int)dataFormat), enumValues, 29) { Text = loc._(nameof(dataFormat)) });

			return items;
		}
		set
		{
			base.Settings = value;

			// Each key is applied only when it is present; absent keys keep their current values.
			var settings = new SettingsHolder(value);
			if (settings.TryGetValue(nameof(Font), out var setting))
			{
				Font = (Font)setting.Value;
			}
			if (settings.TryGetValue(nameof(FontColor), out setting))
			{
				var colors = (PairColor)setting.Value;
				FontColor = colors.Color1;
				BilletColor = colors.Color2;
			}
			if (settings.TryGetValue(nameof(dataFormat), out setting))
			{
				this.dataFormat = (DataFormat)((SelectItem)setting.Value).Value;
			}
		}
	}


    /// <summary>
    /// Display variants of Fibonacci fans data.
    /// </summary>
    public enum DataFormat
    {
        /// <summary>
        /// Display data values without percent.
        /// </summary>
        None = 0,

        /// <summary>
        /// Display data values with percent.
        /// </summary>
        Percent = 1,
    }
}
