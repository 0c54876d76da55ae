using System;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.TPO;

public partial class TPOChartSettings : ICustomizable,IThemeChanged
{
    #region Chart

    /// <summary>
    /// Public and assigned from outside. Style dereferences it directly.
    /// </summary>
    public ChartMvcModel Model;
    public ChartMvcController chartController;
    
    #endregion

    #region Fields

    private DateTimeRange historyRange;
    private bool useCustomStep;
    private Color profileFrameColorHovered;
    private Color profileFrameColorSelected;
    private TPODrawLinesMode valueAreaLinesMode;
    private TPODrawLinesMode singlesDrawLinesMode;
    private TPOChartBarPriceType showMarkerOnEachBar;
    private TPODrawLinesMode pocDrawLinesMode;
    private TPODrawLinesMode midPointDrawLinesMode;
    private TPODrawLinesMode volumeAnalysisPOCDrawLinesMode;
    private TPODrawLinesMode volumeAnalysisValueAreaDrawLinesMode;
    private TPOChartInitialBalanceStyle initialBalanceStyle;
    private TPODrawLinesMode initialBalanceHighDrawLinesMode;
    private TPODrawLinesMode initialBalanceLowDrawLinesMode;
    private TPODrawLinesMode initialBalanceMidDrawLinesMode;
    private TPODrawLinesMode initialBalanceExtension1LinesMode;
    private TPODrawLinesMode initialBalanceExtension2LinesMode;
    private TPODrawLinesMode initialBalanceExtension3LinesMode;
    private TPODrawLinesMode initialBalanceExtension4LinesMode;
    private TPODrawLinesMode additionalLinesMode1;
    private TPODrawLinesMode additionalLinesMode2;
    private TPOChartMarkerType showMarkerOnEachBarShape;
    private TPOChartVAProfilePosition showMarkerOnEachBarPosition;

    #endregion

    #region Properties

	/// <summary>
	/// Plain setter: changing this alone raises no event. Only CustomStep notifies listeners.
	/// </summary>
	public bool UseCustomStep { get => useCustomStep;set=> useCustomStep = value; }

	public bool ShowBar { get => 낒냕냛;set => 낒냕냛 = value; }
	/// <summary>
	/// The colour, border, width and style setters in this class store the value without notifying.
	/// A caller changing only these must trigger a redraw itself.
	/// </summary>
	public ColorResource ShowBarBarUpColor { get => 낒냕낧;set => 낒냕낧 = value; }
	public ColorResource ShowBarBarDownColor { get => 낒냕냲;set => 낒냕냲 = value; }
	public ColorResource ShowBarBarUpBorderColor { get => 낒냕넂;set => 낒냕넂 = value; }
	public ColorResource ShowBarBarDownBorderColor { get => 낒냕냏;set => 낒냕냏 = value; }

	/// <summary>
	/// Unlike ValueAreaPercent, this setter raises RequireRedraw on every assignment, including the
	/// same value. The other redraw setters below follow the same pattern.
	/// </summary>
	public TPOChartColoringMode ColoringMode
	{
		get => 낒냕널;			set
		{
			낒냕널 = value;settingsChanged?.Invoke(TPOChartSettingsChangesType.RequireRedraw);		}
	}
	public TPOChartDisplayStyle DisplayStyle
	{
		get => 낒냕냢;			set
		{
			낒냕냢 = value;settingsChanged?.Invoke(TPOChartSettingsChangesType.RequireRedraw);		}
	}
	/// <summary>
	/// Stored without notification; a new margin shows on the next redraw requested for another
	/// reason.
	/// </summary>
	public int MarginBetweenProfiles { get => 낒냕냙;set => 낒냕냙 = value; }

	public Color ProfileFrameColorHovered { get => profileFrameColorHovered; set => profileFrameColorHovered = value; }
	public int ProfileFrameWidthHovered { get => 낒냕냑; set => 낒냕냑 = value; }
	public LineStyle ProfileFrameStyleHovered { get => 낒냕나; set => 낒냕나 = value; }
	public Color ProfileFrameColorSelected { get => profileFrameColorSelected; set => profileFrameColorSelected = value; }
	public int ProfileFrameWidthSelected { get => 낒냕냅; set => 낒냕냅 = value; }
	public LineStyle ProfileFrameStyleSelected { get => 낒냕낞; set => 낒냕낞 = value; }

	/// <summary>
	/// Toggling visibility only needs a redraw. The value area itself is computed from
	/// ValueAreaPercent.
	/// </summary>
	public bool ShowValueArea
	{ 
		get => 낒냕낮;set
		{
		낒냕낮 = value;
		settingsChanged?.Invoke(TPOChartSettingsChangesType.RequireRedraw);
	}
	}

	/// <summary>
	/// Notifies only when the new value differs by exact double comparison. Re-assigning the same
	/// percent triggers no recalculation.
	/// </summary>
	public double ValueAreaPercent
    {
        get => valueAreaPercent;
        set
        {
            if (valueAreaPercent != value)
            {
                valueAreaPercent = value;
                // RequireRecalculate rather than RequireRedraw: the value area's extent depends on
                // this percent, so cached profile results must be rebuilt, not just repainted.
                settingsChanged?.Invoke(TPOChartSettingsChangesType.RequireRecalculate);
            }
        }
    }

    /// <summary>
    /// Redraw only. The coloring mode chooses how already computed rows are painted.
    /// </summary>
    public TPOOutOfValueAreaColoringMode OutOfValueAreaColoringMode { get => 낒냀낒; set
	    {
		    낒냀낒 = value;
			settingsChanged?.Invoke(TPOChartSettingsChangesType.RequireRedraw);		}
	}

	public ColorResource OutOfValueAreaCustomBackColor { get => 낒냀낭; set => 낒냀낭 = value; }
	public ColorResource OutOfValueAreaCustomTextColor { get => 낒냀넌; set => 낒냀넌 = value; }

	public TPODrawLinesMode ValueAreaLinesMode { 
		get => valueAreaLinesMode; 
		set
		{
		valueAreaLinesMode = value;settingsChanged?.Invoke(TPOChartSettingsChangesType.RequireRedraw);
	}
	}
	public ColorResource VAHVALColor { get => 낒냀냎; set => 낒냀냎 = value; }
	public LineStyle VAHVALLineStyle { get => 낒냀낰; set => 낒냀낰 = value; }
	public int VAHVALLineWidth { get => 낒냀낣; set => 낒냀낣 = value; }

	public  TPODrawLinesMode SinglesDrawLinesMode { 
		get => singlesDrawLinesMode; 
		set
		{
		singlesDrawLinesMode = value;settingsChanged?.Invoke(TPOChartSettingsChangesType.RequireRedraw);
	}
	}

	public ColorResource SinglesColor { get => 낒냀냬; set => 낒냀냬 = value; }

	public LineStyle SinglesLineStyle { get => 낒냀납; set => 낒냀납 = value; }
	public int SinglesLineWidth { get => 낒냀낷; set => 낒냀낷 = value; }

	public TPOChartBarPriceType ShowMarkerOnEachBar { 
		get => showMarkerOnEachBar; 
		set
		{
		showMarkerOnEachBar = value;settingsChanged?.Invoke(TPOChartSettingsChangesType.RequireRedraw);
	}
	}

	/// <summary>
	/// Redraw only, although the type selects which POC is shown. Results for each type are assumed
	/// to be available without recalculation.
	/// </summary>
	public TPOChartPOCType POCType
    {
        get => pocType;
        set
        {
            pocType = value;
            settingsChanged?.Invoke(TPOChartSettingsChangesType.RequireRedraw);        }
    }

    public TPODrawLinesMode POCDrawLinesMode { 
		get => pocDrawLinesMode; 
		set
		{
		pocDrawLinesMode = value;settingsChanged?.Invoke(TPOChartSettingsChangesType.RequireRedraw);
	}
	}
	public ColorResource POCColor { get => 낒냀너; set => 낒냀너 = value; }
	public ColorResource POCFinalColor { get => 낒냀난; set => 낒냀난 = value; }
	public ColorResource POCMigratingColor { get => 낒냀냣; set => 낒냀냣 = value; }
	public LineStyle POCLineStyle { get => 낒냀넎; set => 낒냀넎 = value; }
	public int POCLineWidth { get => 낒냀냤; set => 낒냀냤 = value; }

	/// <summary>
	/// No event is raised here, unlike MidPointDrawLinesMode.
	/// </summary>
	public bool ShowMidPoint { get => 낒냀냡; set => 낒냀냡 = value; }

	public ColorResource MidPointColor { get => 낒냀낙; set => 낒냀낙 = value; }

	public TPODrawLinesMode MidPointDrawLinesMode { 
		get => midPointDrawLinesMode; 
		set
		{
		midPointDrawLinesMode = value;settingsChanged?.Invoke(TPOChartSettingsChangesType.RequireRedraw);
	}
	}

	public ColorResource ExtendMidPointColor { get => 낒냀냕; set => 낒냀냕 = value; }

	public LineStyle ExtendMidPointLineStyle { get => 낒냀냀; set => 낒냀냀 = value; }
	public int ExtendMidPointLineWidth { get => 낒냀냞; set => 낒냀냞 = value; }

	public TPODrawLinesMode VolumeAnalysisPOCDrawLinesMode { 
		get => volumeAnalysisPOCDrawLinesMode; 
		set
		{
		volumeAnalysisPOCDrawLinesMode = value;settingsChanged?.Invoke(TPOChartSettingsChangesType.RequireRedraw);
	}
	}
	public ColorResource VolumeAnalysisPOCLineColor { get => 낒냀넄; set => 낒냀넄 = value; }
	public LineStyle VolumeAnalysisPOCLineStyle { get => 낒냀냮; set => 낒냀냮 = value; }
	public int VolumeAnalysisPOCLineWidth { get => 낒냀냴; set => 낒냀냴 = value; }

	public TPODrawLinesMode VolumeAnalysisValueAreaDrawLinesMode { 
		get => volumeAnalysisValueAreaDrawLinesMode; 
		set
		{
		volumeAnalysisValueAreaDrawLinesMode = value;settingsChanged?.Invoke(TPOChartSettingsChangesType.RequireRedraw);
	}
	}
	public ColorResource VolumeAnalysisValueAreaLineColor { get => 낒냀냄; set => 낒냀냄 = value; }
	public LineStyle VolumeAnalysisValueAreaLineStyle { get => 낒냀냋; set => 낒냀냋 = value; }
	public int VolumeAnalysisValueAreaLineWidth { get => 낒냀낟; set => 낒냀낟 = value; }

	/// <summary>
	/// No event is raised when the initial balance is switched on or off. Only its style, period,
	/// coefficient and line modes notify.
	/// </summary>
	public bool ShowInitialBalance { get => 낒냀냆; set => 낒냀냆 = value; }

	public bool InitialBalanceShowOpenPriceMarkerOnIBBar { get => 낒냀냘; set => 낒냀냘 = value; }

	/// <summary>
	/// Redraw only; the style does not affect InitialBalanceRange.
	/// </summary>
	public TPOChartInitialBalanceStyle InitialBalanceStyle
    {
        get => initialBalanceStyle;
        set
        {
            initialBalanceStyle = value;
            settingsChanged?.Invoke(TPOChartSettingsChangesType.RequireRedraw);                        }
    }

    /// <summary>
    /// RequireRecalculate fires on every set, even when the value is unchanged. InitialBalanceRange
    /// depends on it.
    /// </summary>
    public int InitialBalanceKoeficient
    {
        get => 낒냀남;
        set
        {
            낒냀남 = value;
            settingsChanged?.Invoke(TPOChartSettingsChangesType.RequireRecalculate);
        }
    }

    /// <summary>
    /// Like the coefficient, the period feeds InitialBalanceRange, so any set asks for a
    /// recalculation.
    /// </summary>
    public BasePeriod InitialBalancePeriod
    {
        get => 낒냀낺;
        set
        {
            낒냀낺 = value;
            settingsChanged?.Invoke(TPOChartSettingsChangesType.RequireRecalculate);
        }
    }

    /// <summary>
    /// Result is InitialBalanceKoeficient times the tick length of one InitialBalancePeriod, e.g. 3
    /// × 600 ticks = 1800. The int is widened to long before multiplying, so the product is
    /// computed in 64 bits. It is recomputed on every read and has no backing field.
    /// </summary>
    public long InitialBalanceRange => InitialBalanceKoeficient * Period.TicksInBasePeriod(InitialBalancePeriod);

	public TPODrawLinesMode InitialBalanceHighDrawLinesMode
    {
        get => initialBalanceHighDrawLinesMode;
        set
        {
            initialBalanceHighDrawLinesMode = value;
            settingsChanged?.Invoke(TPOChartSettingsChangesType.RequireRedraw);
        }
    }

	public ColorResource InitialBalanceHighLineColor { get => 낒냀냸;set => 낒냀냸 = value; }
	public LineStyle InitialBalanceHighLineStyle { get => 낒냀낸; set => 낒냀낸 = value; }
	public int InitialBalanceHighLineWidth { get => 낒냀낦; set => 낒냀낦 = value; }

	public TPODrawLinesMode InitialBalanceLowDrawLinesMode
    {
        get => initialBalanceLowDrawLinesMode;
        set
        {
            initialBalanceLowDrawLinesMode = value;
            settingsChanged?.Invoke(TPOChartSettingsChangesType.RequireRedraw);
        }
    }

	public ColorResource InitialBalanceLowLineColor { get => 낒냀냵;set => 낒냀냵 = value; }
	public LineStyle InitialBalanceLowLineStyle { get => 낒냀냚; set => 낒냀냚 = value; }
	public int InitialBalanceLowLineWidth { get => 낒냀냇; set => 낒냀냇 = value; }

	public TPODrawLinesMode InitialBalanceMidDrawLinesMode
    {
        get => initialBalanceMidDrawLinesMode;
        set
        {
            initialBalanceMidDrawLinesMode = value;
            settingsChanged?.Invoke(TPOChartSettingsChangesType.RequireRedraw);
        }
    }

	public ColorResource InitialBalanceMidLineColor { get => 낒냀넏; set => 낒냀넏 = value; }
	public LineStyle InitialBalanceMidLineStyle { get => 낒냀냧; set => 낒냀냧 = value; }
	public int InitialBalanceMidLineWidth { get => 낒냀냪; set => 낒냀냪 = value; }

	public TPODrawLinesMode InitialBalanceExtension1LinesMode
    {
        get => initialBalanceExtension1LinesMode;
        set
        {
            initialBalanceExtension1LinesMode = value;
            settingsChanged?.Invoke(TPOChartSettingsChangesType.RequireRedraw);
        }
    }

	/// <summary>
	/// Stored silently; only the matching LinesMode setter notifies listeners.
	/// </summary>
	public int InitialBalanceExtension1Value { get => 낒냀넑; set => 낒냀넑 = value; }
	public ColorResource InitialBalanceExtension1UpperLineColor { get => 낒냀낵; set => 낒냀낵 = value; }
	public LineStyle InitialBalanceExtension1UpperLineStyle { get => 낒냀났; set => 낒냀났 = value; }
	public int InitialBalanceExtension1UpperLineWidth { get => 낒냀낡; set => 낒냀낡 = value; }
	public ColorResource InitialBalanceExtension1BottomLineColor { get => 낒냀낲; set => 낒냀낲 = value; }
	public LineStyle InitialBalanceExtension1BottomLineStyle { get => 낒냀낕; set => 낒냀낕 = value; }
	public int InitialBalanceExtension1BottomLineWidth { get => 낒냀낢; set => 낒냀낢 = value; }

	public TPODrawLinesMode InitialBalanceExtension2LinesMode
    {
        get => initialBalanceExtension2LinesMode;
        set
        {
            initialBalanceExtension2LinesMode = value;
            settingsChanged?.Invoke(TPOChartSettingsChangesType.RequireRedraw);
        }
    }

	public int InitialBalanceExtension2Value { get => 낒냀낾;set => 낒냀낾 = value; }
	public ColorResource InitialBalanceExtension2UpperLineColor { get => 낒냀낓; set => 낒냀낓 = value; }
	public LineStyle InitialBalanceExtension2UpperLineStyle { get => 낒냀낻; set => 낒냀낻 = value; }
	public int InitialBalanceExtension2UpperLineWidth { get => 낒냀냐; set => 낒냀냐 = value; }
	public ColorResource InitialBalanceExtension2BottomLineColor { get => 낒냀냝; set => 낒냀냝 = value; }
	public LineStyle InitialBalanceExtension2BottomLineStyle { get => 낒냀냜; set => 낒냀냜 = value; }
	public int InitialBalanceExtension2BottomLineWidth { get => 낒냀냻; set => 낒냀냻 = value; }

	public TPODrawLinesMode InitialBalanceExtension3LinesMode
    {
        get => initialBalanceExtension3LinesMode;
        set
        {
            initialBalanceExtension3LinesMode = value;
            settingsChanged?.Invoke(TPOChartSettingsChangesType.RequireRedraw);
        }
    }

	public int InitialBalanceExtension3Value { get => 낒냀냱; set => 낒냀냱 = value; }
	public ColorResource InitialBalanceExtension3UpperLineColor { get => 낒냀냠; set => 낒냀냠 = value; }
	public LineStyle InitialBalanceExtension3UpperLineStyle { get => 낒냀낔; set => 낒냀낔 = value; }
	public int InitialBalanceExtension3UpperLineWidth { get => 낒냀냩; set => 낒냀냩 = value; }
	public ColorResource InitialBalanceExtension3BottomLineColor { get => 낒냀냗; set => 낒냀냗 = value; }
	public LineStyle InitialBalanceExtension3BottomLineStyle { get => 낒냀냿; set => 낒냀냿 =value; }
	public int InitialBalanceExtension3BottomLineWidth { get => 낒냀낫; set => 낒냀낫 = value; }

	public TPODrawLinesMode InitialBalanceExtension4LinesMode
    {
        get => initialBalanceExtension4LinesMode;
        set
        {
            initialBalanceExtension4LinesMode = value;
            settingsChanged?.Invoke(TPOChartSettingsChangesType.RequireRedraw);
        }
    }

	public int InitialBalanceExtension4Value { get => 낒냀냃; set => 낒냀냃 = value; }
	public ColorResource InitialBalanceExtension4UpperLineColor { get => 낒냀냒; set => 낒냀냒 =value; }
	public LineStyle InitialBalanceExtension4UpperLineStyle { get => 낒냀넇; set => 낒냀넇 = value; }
	public int InitialBalanceExtension4UpperLineWidth { get => 낒냀냾; set => 낒냀냾 = value; }
	public ColorResource InitialBalanceExtension4BottomLineColor { get => 낒냀낖; set => 낒냀낖 = value; }

	public int BuildFromKoeficient { get => 낒냕낪; set => 낒냕낪 = value; }
	/// <summary>
	/// A new aggregation object is built on each read from BuildFromPeriod and BuildFromKoeficient,
	/// always with tick history.
	/// </summary>
	public HistoryAggregationTime BuildFromHistoryAggregation => new HistoryAggregationTime(new Period(BuildFromPeriod, BuildFromKoeficient), HistoryType.Tick);
	public int ProfileKoeficient { get => 낒냕낱; set => 낒냕낱 = value; }
	/// <summary>
	/// Style has no field of its own. It reads Model and writes through chartController, so both
	/// must be assigned before the first access, or a null reference is thrown.
	/// </summary>
	public ChartDrawingType Style { get => Model.ChartDrawingType; set
		{
		// The command is executed before listeners are told to redraw, so a redraw sees the new
		// drawing type.
		chartController.ExecuteCommand(new ChartMvcCommand(ModelDataType.Style), value);
		settingsChanged?.Invoke(TPOChartSettingsChangesType.RequireRedraw);		}	}
	public DateTimeRange HistoryRange { get => historyRange; set => historyRange = value; }
	/// <summary>
	/// Redraw only; no recalculation is requested when the step changes.
	/// </summary>
	public int CustomStep { get => 낒냕냷; set
		{
		낒냕냷 = value;
		settingsChanged?.Invoke(TPOChartSettingsChangesType.RequireRedraw);	}	}
	/// <summary>
	/// Raises RequireRedraw on every set, same as CustomStep.
	/// </summary>
	public bool SynhronizeVolumeAnalysisCustomeStepWithTPOCustomeStep { get => 낒냕냊; set
		{
		낒냕냊 = value;
		settingsChanged?.Invoke(TPOChartSettingsChangesType.RequireRedraw);	}	}

	/// <summary>
	/// Readonly references: the instances cannot be replaced after construction, but their own
	/// members can still change.
	/// </summary>
	public readonly VolumeProfileContentSettings VolumeProfileContentSettings;
	public readonly VolumeProfileFootprint VolumeProfileFootprint;
	/// <summary>
	/// A single delegate, invoked with ?. everywhere. With no subscriber, setters just store the
	/// value.
	/// </summary>
	private Action<TPOChartSettingsChangesType> settingsChanged;
	private bool profileRowFormatFlag;
    private bool profileRowAlignmentFlag;
    private NativeAlignment profileRowAlignment;
    public StringFormat profileRowStringFormat ;
    #endregion
}
