using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;

namespace TradingPlatform.PresentationLayer.Renderers.Chart;

/// <summary>
/// Represents tool for drawing fibonacci ellipse chart element.
/// </summary>
public class FibonacciEllipseDataCacheTool : BaseFibonacciDataCacheTool
{
    /// <summary>
    /// Returns the type of the Fibonacci ellipse tool.
    /// </summary>
    public override DrawingType Type => DrawingType.FibonacciEllipse;

    /// <summary>
    /// Technical line pen.
    /// </summary>
    internal Pen TechicalPen { get; private set; }

    /// <summary>
    /// Location where the Fibonacci ellipse' texts will draw
    /// </summary>
    public ArcBilletlocation billetLocation = ArcBilletlocation.fixedBot;
    /// <summary>
    /// Displayed format data levels with degrees or without it.
    /// </summary>
    public DataFormat dataFormat = DataFormat.Degree;

    /// <summary>
    /// Initializes a new instance of the <see cref="FibonacciEllipseDataCacheTool"/> class.
    /// </summary>
    public FibonacciEllipseDataCacheTool()
    {
        // The pen starts as white, 10 wide; nothing in this class changes it afterwards.
        TechicalPen = new Pen(Color.White, 10); // default value
        // The ellipse takes exactly two anchor points, matching MinPointsCount and MaxPointsCount.
        InitPoints(2);
    }

    /// <summary>
    /// Initializes a block of properties related to chart drawing.
    /// </summary>
    protected override void InitBlock()
    {
        base.InitBlock();

        // Default levels are percentages: 61.8 and 161.8 sit on either side of the 100 level.
        InitFibLines(new[] { 61.8, 100, 161.8 });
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
	/// Returns the setting items for fibonacci ellipse.
	/// </summary>
	public override IList<SettingItem> Settings
	{
		get
		{
			// The base list comes first and the items below are appended to it, so their order
			// numbers (7, 31–33) set where they show up among the base items.
			IList<SettingItem> items = base.Settings;

			var enumValues = new List<SelectItem>
			{
				new SelectItem(loc._(DataFormat.None.GetDescription()), (int)DataFormat.None),
				new SelectItem(loc._(DataFormat.Degree.GetDescription()), (int)DataFormat.Degree),
			};

			// Font, colours and label placement are enabled only while dataFormat is Degree; with
			// None they are greyed out.
			var relationEnability = new SettingItemRelationEnability(nameof(dataFormat), new object[]
			{
				enumValues.First(x => (int)x.Value == (int)DataFormat.Degree)
			});

			items.Add(new SettingItemFont(nameof(Font), Font, 32) { Text = loc._(nameof(Font)), Relation = relationEnability });
			// A single paired item holds both text and label background colours, so the setter
			// unpacks Color1 to FontColor and Color2 to BilletColor.
			items.Add(new SettingItemPairColor(nameof(FontColor), new PairColor(FontColor, BilletColor, loc._(nameof(FontColor)), loc._(nameof(BilletColor))), 33) { Text = loc._(nameof(FontColor) + "_" + nameof(BilletColor)), Relation = relationEnability });

			var bilLocations = new List<SelectItem>()
			{
				new SelectItem(loc._(ArcBilletlocation.fixedBot.GetDescription()), (int)ArcBilletlocation.fixedBot),
				new SelectItem(loc._(ArcBilletlocation.fixedTop.GetDescription()), (int)ArcBilletlocation.fixedTop),
				new SelectItem(loc._(ArcBilletlocation.floatingTop.GetDescription()), (int)ArcBilletlocation.floatingTop),
				new SelectItem(loc._(ArcBilletlocation.floationgBot.GetDescription()), (int)ArcBilletlocation.floationgBot)
			};
			// GetItemByValue preselects the entry that matches the current billetLocation.
			items.Add(new SettingItemSelectorLocalized(nameof(billetLocation), bilLocations.GetItemByValue((int)billetLocation), bilLocations, 31) { Text = loc._(nameof(billetLocation)), Relation = relationEnability });
			items.Add(new SettingItemSelectorLocalized(nameof(dataFormat), enumValues.GetItemByValue((int)dataFormat), enumValues, 7) { Text = loc._(nameof(dataFormat)) });
			return items;
		}
		set
		{
			// The base applies its shared settings first; the keys below then override the fields
			// specific to the ellipse.
			base.Settings = value;

			var settings = new SettingsHolder(value);
			// A missing key leaves the current value as it is, so a partial settings list changes
			// only what it contains.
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
			if (settings.TryGetValue(nameof(billetLocation), out setting))
			{
				// The selector stores a SelectItem whose Value is the enum's int, so it is cast
				// back through that int.
				this.billetLocation = (ArcBilletlocation)((SelectItem)setting.Value).Value;
			}
			if (settings.TryGetValue(nameof(dataFormat), out setting))
			{
				this.dataFormat = this.dataFormat = (DataFormat)((SelectItem)setting.Value).Value;
			}
		}
	}

    /// <summary>
    /// Display variants of Fibonacci ellipse data.
    /// </summary>
    public enum DataFormat
    {
        /// <summary>
        /// Display data values without degree.
        /// </summary>
        [Description("None")]
        None = 0,

        /// <summary>
        /// Display data values with degree.
        /// </summary>
        [Description("Degree")]
        Degree = 1,
    }
}
