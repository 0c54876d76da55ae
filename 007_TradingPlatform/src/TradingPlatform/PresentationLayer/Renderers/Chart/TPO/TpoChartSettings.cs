/*
 * Holds the display and calculation options of a TPO chart as properties over private fields, and
 * reports changes through the single settingsChanged callback. Setters that only change how
 * existing profiles look raise RequireRedraw, while the value-area percentage and the
 * initial-balance period settings raise RequireRecalculate. Plain color, line-style and width
 * properties store the value and raise nothing. Each notifying setter writes its field before
 * invoking the callback, so a handler that reads the property back sees the new value. The chart
 * style is not stored here: it is read from Model and written through chartController, so both
 * must be assigned before Style is used.
 */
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
    /// Style reads its value from this model, so reading Style while Model is null throws
    /// NullReferenceException.
    /// </summary>
    public ChartMvcModel Model;
    /// <summary>
    /// The Style setter sends its value through this controller as a ModelDataType.Style command
    /// instead of writing a field, so the controller must be assigned before Style is set.
    /// </summary>
    public ChartMvcController chartController;
    
    #endregion

    #region Fields

    /// <summary>
    /// Backs HistoryRange, which stores the range and raises no change notification.
    /// </summary>
    private DateTimeRange historyRange;
    private bool useCustomStep;
    private Color profileFrameColorHovered;
    private Color profileFrameColorSelected;
    /// <summary>
    /// Each line-mode field from here down to additionalLinesMode2 holds the drawing mode for one
    /// kind of level line; the ones exposed below all use setters that raise RequireRedraw.
    /// </summary>
    private TPODrawLinesMode valueAreaLinesMode;
    private TPODrawLinesMode singlesDrawLinesMode;
    /// <summary>
    /// Typed as TPOChartBarPriceType, not a bool, so ShowMarkerOnEachBar selects which bar price
    /// gets a marker rather than just turning markers on or off.
    /// </summary>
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
	/// Stores the flag only; unlike CustomStep, changing it raises no notification, so nothing is
	/// redrawn until something else triggers it.
	/// </summary>
	public bool UseCustomStep { get => useCustomStep;set=> useCustomStep = value; }

	/// <summary>
	/// ShowBar and the four bar colors below only store values and raise no notification.
	/// </summary>
	public bool ShowBar { get => showBar;set => showBar = value; }
	public ColorResource ShowBarBarUpColor { get => showBarBarUpColor;set => showBarBarUpColor = value; }
	public ColorResource ShowBarBarDownColor { get => showBarBarDownColor;set => showBarBarDownColor = value; }
	public ColorResource ShowBarBarUpBorderColor { get => showBarBarUpBorderColor;set => showBarBarUpBorderColor = value; }
	public ColorResource ShowBarBarDownBorderColor { get => showBarBarDownBorderColor;set => showBarBarDownBorderColor = value; }

	/// <summary>
	/// Raises RequireRedraw on every assignment, even when the new mode equals the current one.
	/// </summary>
	public TPOChartColoringMode ColoringMode
	{
		get => coloringMode;			set
		{
			coloringMode = value;settingsChanged?.Invoke(TPOChartSettingsChangesType.RequireRedraw);		}
	}
	public TPOChartDisplayStyle DisplayStyle
	{
		get => displayStyle;			set
		{
			displayStyle = value;settingsChanged?.Invoke(TPOChartSettingsChangesType.RequireRedraw);		}
	}
	/// <summary>
	/// Stored without notification, so a new margin shows up only on the next redraw caused by
	/// another change.
	/// </summary>
	public int MarginBetweenProfiles { get => marginBetweenProfiles;set => marginBetweenProfiles = value; }

	/// <summary>
	/// The hovered and selected frame color, width and style properties only store values and raise
	/// no notification.
	/// </summary>
	public Color ProfileFrameColorHovered { get => profileFrameColorHovered; set => profileFrameColorHovered = value; }
	public int ProfileFrameWidthHovered { get => profileFrameWidthHovered; set => profileFrameWidthHovered = value; }
	public LineStyle ProfileFrameStyleHovered { get => profileFrameStyleHovered; set => profileFrameStyleHovered = value; }
	public Color ProfileFrameColorSelected { get => profileFrameColorSelected; set => profileFrameColorSelected = value; }
	public int ProfileFrameWidthSelected { get => profileFrameWidthSelected; set => profileFrameWidthSelected = value; }
	public LineStyle ProfileFrameStyleSelected { get => profileFrameStyleSelected; set => profileFrameStyleSelected = value; }

	/// <summary>
	/// Turning the value area on or off only redraws, because its extent comes from
	/// ValueAreaPercent and does not depend on whether it is shown.
	/// </summary>
	public bool ShowValueArea
	{ 
		get => showValueArea;set
		{
		showValueArea = value;
		settingsChanged?.Invoke(TPOChartSettingsChangesType.RequireRedraw);
	}
	}

	/// <summary>
	/// This is the only setter here that checks for a change first, so a repeat value does not
	/// trigger a costly recalculation. Example: with 70 stored, assigning 70 does nothing, while
	/// assigning 68 stores it and raises RequireRecalculate once. Because NaN never equals itself,
	/// assigning NaN passes the check and raises the notification every time.
	/// </summary>
	public double ValueAreaPercent
    {
        get => valueAreaPercent;
        set
        {
            if (valueAreaPercent != value)
            {
                valueAreaPercent = value;
                settingsChanged?.Invoke(TPOChartSettingsChangesType.RequireRecalculate);
            }
        }
    }

    /// <summary>
    /// Raises RequireRedraw on every assignment; the two custom colors it may use are stored
    /// without notification.
    /// </summary>
    public TPOOutOfValueAreaColoringMode OutOfValueAreaColoringMode { get => outOfValueAreaColoringMode; set
	    {
		    outOfValueAreaColoringMode = value;
			settingsChanged?.Invoke(TPOChartSettingsChangesType.RequireRedraw);		}
	}

	public ColorResource OutOfValueAreaCustomBackColor { get => outOfValueAreaCustomBackColor; set => outOfValueAreaCustomBackColor = value; }
	public ColorResource OutOfValueAreaCustomTextColor { get => outOfValueAreaCustomTextColor; set => outOfValueAreaCustomTextColor = value; }

	/// <summary>
	/// Assigns the mode and then raises RequireRedraw, with no check for an unchanged value.
	/// </summary>
	public TPODrawLinesMode ValueAreaLinesMode { 
		get => valueAreaLinesMode; 
		set
		{
		valueAreaLinesMode = value;settingsChanged?.Invoke(TPOChartSettingsChangesType.RequireRedraw);
	}
	}
	/// <summary>
	/// These three VAH/VAL properties read and write the vahVal* fields and raise no notification.
	/// </summary>
	public ColorResource VAHVALColor { get => vahValColor; set => vahValColor = value; }
	public LineStyle VAHVALLineStyle { get => vahValLineStyle; set => vahValLineStyle = value; }
	public int VAHVALLineWidth { get => vahValLineWidth; set => vahValLineWidth = value; }

	/// <summary>
	/// Same pattern as ValueAreaLinesMode: the field is written first, then RequireRedraw is
	/// raised.
	/// </summary>
	public  TPODrawLinesMode SinglesDrawLinesMode { 
		get => singlesDrawLinesMode; 
		set
		{
		singlesDrawLinesMode = value;settingsChanged?.Invoke(TPOChartSettingsChangesType.RequireRedraw);
	}
	}

	/// <summary>
	/// SinglesColor, SinglesLineStyle and SinglesLineWidth are stored without notification.
	/// </summary>
	public ColorResource SinglesColor { get => singlesColor; set => singlesColor = value; }

	public LineStyle SinglesLineStyle { get => singlesLineStyle; set => singlesLineStyle = value; }
	public int SinglesLineWidth { get => singlesLineWidth; set => singlesLineWidth = value; }

	/// <summary>
	/// Raises RequireRedraw after storing, so markers are redrawn without recalculating profiles.
	/// </summary>
	public TPOChartBarPriceType ShowMarkerOnEachBar { 
		get => showMarkerOnEachBar; 
		set
		{
		showMarkerOnEachBar = value;settingsChanged?.Invoke(TPOChartSettingsChangesType.RequireRedraw);
	}
	}

	/// <summary>
	/// Changing the POC type only redraws, so the values needed for each POC type are expected to
	/// exist already.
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
	/// <summary>
	/// The plain, final and migrating POC colors are three separate values, all stored without
	/// notification.
	/// </summary>
	public ColorResource POCColor { get => pocColor; set => pocColor = value; }
	public ColorResource POCFinalColor { get => pocFinalColor; set => pocFinalColor = value; }
	public ColorResource POCMigratingColor { get => pocMigratingColor; set => pocMigratingColor = value; }
	public LineStyle POCLineStyle { get => pocLineStyle; set => pocLineStyle = value; }
	public int POCLineWidth { get => pocLineWidth; set => pocLineWidth = value; }

	/// <summary>
	/// Stored without notification, unlike MidPointDrawLinesMode below, which redraws.
	/// </summary>
	public bool ShowMidPoint { get => showMidPoint; set => showMidPoint = value; }

	public ColorResource MidPointColor { get => midPointColor; set => midPointColor = value; }

	public TPODrawLinesMode MidPointDrawLinesMode { 
		get => midPointDrawLinesMode; 
		set
		{
		midPointDrawLinesMode = value;settingsChanged?.Invoke(TPOChartSettingsChangesType.RequireRedraw);
	}
	}

	/// <summary>
	/// ExtendMidPointColor uses its own field, while the two properties after it read and write
	/// midPointLineStyle and midPointLineWidth.
	/// </summary>
	public ColorResource ExtendMidPointColor { get => extendMidPointColor; set => extendMidPointColor = value; }

	public LineStyle ExtendMidPointLineStyle { get => midPointLineStyle; set => midPointLineStyle = value; }
	public int ExtendMidPointLineWidth { get => midPointLineWidth; set => midPointLineWidth = value; }

	/// <summary>
	/// The volume-analysis POC and value-area line modes both follow the same redraw-on-set
	/// pattern.
	/// </summary>
	public TPODrawLinesMode VolumeAnalysisPOCDrawLinesMode { 
		get => volumeAnalysisPOCDrawLinesMode; 
		set
		{
		volumeAnalysisPOCDrawLinesMode = value;settingsChanged?.Invoke(TPOChartSettingsChangesType.RequireRedraw);
	}
	}
	public ColorResource VolumeAnalysisPOCLineColor { get => volumeAnalysisPocLineColor; set => volumeAnalysisPocLineColor = value; }
	public LineStyle VolumeAnalysisPOCLineStyle { get => volumeAnalysisPocLineStyle; set => volumeAnalysisPocLineStyle = value; }
	public int VolumeAnalysisPOCLineWidth { get => volumeAnalysisPocLineWidth; set => volumeAnalysisPocLineWidth = value; }

	public TPODrawLinesMode VolumeAnalysisValueAreaDrawLinesMode { 
		get => volumeAnalysisValueAreaDrawLinesMode; 
		set
		{
		volumeAnalysisValueAreaDrawLinesMode = value;settingsChanged?.Invoke(TPOChartSettingsChangesType.RequireRedraw);
	}
	}
	public ColorResource VolumeAnalysisValueAreaLineColor { get => volumeAnalysisValueAreaLineColor; set => volumeAnalysisValueAreaLineColor = value; }
	public LineStyle VolumeAnalysisValueAreaLineStyle { get => volumeAnalysisValueAreaLineStyle; set => volumeAnalysisValueAreaLineStyle = value; }
	public int VolumeAnalysisValueAreaLineWidth { get => volumeAnalysisValueAreaLineWidth; set => volumeAnalysisValueAreaLineWidth = value; }

	/// <summary>
	/// ShowInitialBalance and the open-price marker flag below only store values and raise no
	/// notification.
	/// </summary>
	public bool ShowInitialBalance { get => showInitialBalance; set => showInitialBalance = value; }

	public bool InitialBalanceShowOpenPriceMarkerOnIBBar { get => initialBalanceShowOpenPriceMarkerOnIBBar; set => initialBalanceShowOpenPriceMarkerOnIBBar = value; }

	/// <summary>
	/// Changing the initial-balance style redraws only; the range itself depends on the koeficient
	/// and period below.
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
    /// Reads and writes initialBalancePeriodValue and raises RequireRecalculate on every
    /// assignment, because it is one factor of InitialBalanceRange.
    /// </summary>
    public int InitialBalanceKoeficient
    {
        get => initialBalancePeriodValue;
        set
        {
            initialBalancePeriodValue = value;
            settingsChanged?.Invoke(TPOChartSettingsChangesType.RequireRecalculate);
        }
    }

    /// <summary>
    /// The second factor of InitialBalanceRange; any assignment raises RequireRecalculate.
    /// </summary>
    public BasePeriod InitialBalancePeriod
    {
        get => initialBalanceBasePeriod;
        set
        {
            initialBalanceBasePeriod = value;
            settingsChanged?.Invoke(TPOChartSettingsChangesType.RequireRecalculate);
        }
    }

    /// <summary>
    /// Computed on each read and never cached. The int koeficient is promoted to long before the
    /// multiply, so the product is calculated in 64 bits. Example: a koeficient of 60 and a base
    /// period for which TicksInBasePeriod returns T give 60 * T. A zero or negative koeficient is
    /// not rejected and gives a zero or negative range.
    /// </summary>
    public long InitialBalanceRange => InitialBalanceKoeficient * Period.TicksInBasePeriod(InitialBalancePeriod);

	/// <summary>
	/// The initial-balance high, low and mid line modes each store their field and then raise
	/// RequireRedraw.
	/// </summary>
	public TPODrawLinesMode InitialBalanceHighDrawLinesMode
    {
        get => initialBalanceHighDrawLinesMode;
        set
        {
            initialBalanceHighDrawLinesMode = value;
            settingsChanged?.Invoke(TPOChartSettingsChangesType.RequireRedraw);
        }
    }

	public ColorResource InitialBalanceHighLineColor { get => initialBalanceHighLineColor;set => initialBalanceHighLineColor = value; }
	public LineStyle InitialBalanceHighLineStyle { get => initialBalanceHighLineStyle; set => initialBalanceHighLineStyle = value; }
	public int InitialBalanceHighLineWidth { get => initialBalanceHighLineWidth; set => initialBalanceHighLineWidth = value; }

	public TPODrawLinesMode InitialBalanceLowDrawLinesMode
    {
        get => initialBalanceLowDrawLinesMode;
        set
        {
            initialBalanceLowDrawLinesMode = value;
            settingsChanged?.Invoke(TPOChartSettingsChangesType.RequireRedraw);
        }
    }

	public ColorResource InitialBalanceLowLineColor { get => initialBalanceLowLineColor;set => initialBalanceLowLineColor = value; }
	public LineStyle InitialBalanceLowLineStyle { get => initialBalanceLowLineStyle; set => initialBalanceLowLineStyle = value; }
	public int InitialBalanceLowLineWidth { get => initialBalanceLowLineWidth; set => initialBalanceLowLineWidth = value; }

	public TPODrawLinesMode InitialBalanceMidDrawLinesMode
    {
        get => initialBalanceMidDrawLinesMode;
        set
        {
            initialBalanceMidDrawLinesMode = value;
            settingsChanged?.Invoke(TPOChartSettingsChangesType.RequireRedraw);
        }
    }

	public ColorResource InitialBalanceMidLineColor { get => initialBalanceMidLineColor; set => initialBalanceMidLineColor = value; }
	public LineStyle InitialBalanceMidLineStyle { get => initialBalanceMidLineStyle; set => initialBalanceMidLineStyle = value; }
	public int InitialBalanceMidLineWidth { get => initialBalanceMidLineWidth; set => initialBalanceMidLineWidth = value; }

	/// <summary>
	/// Each of the four extension levels has a lines mode that redraws, plus a value and upper and
	/// bottom line settings that are only stored.
	/// </summary>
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
	/// The extension value is kept in the initialBalanceExtension1Percent field and raises no
	/// notification.
	/// </summary>
	public int InitialBalanceExtension1Value { get => initialBalanceExtension1Percent; set => initialBalanceExtension1Percent = value; }
	public ColorResource InitialBalanceExtension1UpperLineColor { get => initialBalanceExtension1UpperLineColor; set => initialBalanceExtension1UpperLineColor = value; }
	public LineStyle InitialBalanceExtension1UpperLineStyle { get => initialBalanceExtension1UpperLineStyle; set => initialBalanceExtension1UpperLineStyle = value; }
	public int InitialBalanceExtension1UpperLineWidth { get => initialBalanceExtension1UpperLineWidth; set => initialBalanceExtension1UpperLineWidth = value; }
	public ColorResource InitialBalanceExtension1BottomLineColor { get => initialBalanceExtension1BottomLineColor; set => initialBalanceExtension1BottomLineColor = value; }
	public LineStyle InitialBalanceExtension1BottomLineStyle { get => initialBalanceExtension1BottomLineStyle; set => initialBalanceExtension1BottomLineStyle = value; }
	public int InitialBalanceExtension1BottomLineWidth { get => initialBalanceExtension1BottomLineWidth; set => initialBalanceExtension1BottomLineWidth = value; }

	public TPODrawLinesMode InitialBalanceExtension2LinesMode
    {
        get => initialBalanceExtension2LinesMode;
        set
        {
            initialBalanceExtension2LinesMode = value;
            settingsChanged?.Invoke(TPOChartSettingsChangesType.RequireRedraw);
        }
    }

	/// <summary>
	/// Stored in initialBalanceExtension2Percent without notification.
	/// </summary>
	public int InitialBalanceExtension2Value { get => initialBalanceExtension2Percent;set => initialBalanceExtension2Percent = value; }
	public ColorResource InitialBalanceExtension2UpperLineColor { get => initialBalanceExtension2UpperLineColor; set => initialBalanceExtension2UpperLineColor = value; }
	public LineStyle InitialBalanceExtension2UpperLineStyle { get => initialBalanceExtension2UpperLineStyle; set => initialBalanceExtension2UpperLineStyle = value; }
	public int InitialBalanceExtension2UpperLineWidth { get => initialBalanceExtension2UpperLineWidth; set => initialBalanceExtension2UpperLineWidth = value; }
	public ColorResource InitialBalanceExtension2BottomLineColor { get => initialBalanceExtension2BottomLineColor; set => initialBalanceExtension2BottomLineColor = value; }
	public LineStyle InitialBalanceExtension2BottomLineStyle { get => initialBalanceExtension2BottomLineStyle; set => initialBalanceExtension2BottomLineStyle = value; }
	public int InitialBalanceExtension2BottomLineWidth { get => initialBalanceExtension2BottomLineWidth; set => initialBalanceExtension2BottomLineWidth = value; }

	public TPODrawLinesMode InitialBalanceExtension3LinesMode
    {
        get => initialBalanceExtension3LinesMode;
        set
        {
            initialBalanceExtension3LinesMode = value;
            settingsChanged?.Invoke(TPOChartSettingsChangesType.RequireRedraw);
        }
    }

	/// <summary>
	/// Stored in initialBalanceExtension3Percent without notification.
	/// </summary>
	public int InitialBalanceExtension3Value { get => initialBalanceExtension3Percent; set => initialBalanceExtension3Percent = value; }
	public ColorResource InitialBalanceExtension3UpperLineColor { get => initialBalanceExtension3UpperLineColor; set => initialBalanceExtension3UpperLineColor = value; }
	public LineStyle InitialBalanceExtension3UpperLineStyle { get => initialBalanceExtension3UpperLineStyle; set => initialBalanceExtension3UpperLineStyle = value; }
	public int InitialBalanceExtension3UpperLineWidth { get => initialBalanceExtension3UpperLineWidth; set => initialBalanceExtension3UpperLineWidth = value; }
	public ColorResource InitialBalanceExtension3BottomLineColor { get => initialBalanceExtension3BottomLineColor; set => initialBalanceExtension3BottomLineColor = value; }
	public LineStyle InitialBalanceExtension3BottomLineStyle { get => initialBalanceExtension3BottomLineStyle; set => initialBalanceExtension3BottomLineStyle =value; }
	public int InitialBalanceExtension3BottomLineWidth { get => initialBalanceExtension3BottomLineWidth; set => initialBalanceExtension3BottomLineWidth = value; }

	public TPODrawLinesMode InitialBalanceExtension4LinesMode
    {
        get => initialBalanceExtension4LinesMode;
        set
        {
            initialBalanceExtension4LinesMode = value;
            settingsChanged?.Invoke(TPOChartSettingsChangesType.RequireRedraw);
        }
    }

	/// <summary>
	/// Stored in initialBalanceExtension4Percent without notification.
	/// </summary>
	public int InitialBalanceExtension4Value { get => initialBalanceExtension4Percent; set => initialBalanceExtension4Percent = value; }
	public ColorResource InitialBalanceExtension4UpperLineColor { get => initialBalanceExtension4UpperLineColor; set => initialBalanceExtension4UpperLineColor =value; }
	public LineStyle InitialBalanceExtension4UpperLineStyle { get => initialBalanceExtension4UpperLineStyle; set => initialBalanceExtension4UpperLineStyle = value; }
	public int InitialBalanceExtension4UpperLineWidth { get => initialBalanceExtension4UpperLineWidth; set => initialBalanceExtension4UpperLineWidth = value; }
	public ColorResource InitialBalanceExtension4BottomLineColor { get => initialBalanceExtension4BottomLineColor; set => initialBalanceExtension4BottomLineColor = value; }

	/// <summary>
	/// Reads and writes buildFromPeriodValue and raises no notification.
	/// </summary>
	public int BuildFromKoeficient { get => buildFromPeriodValue; set => buildFromPeriodValue = value; }
	/// <summary>
	/// Builds a new HistoryAggregationTime on every read from BuildFromPeriod and
	/// BuildFromKoeficient, always with HistoryType.Tick, so later changes to either input affect
	/// the next read.
	/// </summary>
	public HistoryAggregationTime BuildFromHistoryAggregation => new HistoryAggregationTime(new Period(BuildFromPeriod, BuildFromKoeficient), HistoryType.Tick);
	/// <summary>
	/// Reads and writes profilePeriodValue without notification.
	/// </summary>
	public int ProfileKoeficient { get => profilePeriodValue; set => profilePeriodValue = value; }
	/// <summary>
	/// The getter reads Model.ChartDrawingType directly. Because the setter keeps no copy, a read
	/// after a set returns whatever the model holds after the controller has run the command.
	/// </summary>
	public ChartDrawingType Style { get => Model.ChartDrawingType; set
		{
		// The command runs before the redraw notification, so a handler that reacts to the redraw
		// sees the model after the style change.
		chartController.ExecuteCommand(new ChartMvcCommand(ModelDataType.Style), value);
		settingsChanged?.Invoke(TPOChartSettingsChangesType.RequireRedraw);		}	}
	public DateTimeRange HistoryRange { get => historyRange; set => historyRange = value; }
	/// <summary>
	/// The custom step is kept in rowSizeInTicks; assigning it raises RequireRedraw, not
	/// RequireRecalculate.
	/// </summary>
	public int CustomStep { get => rowSizeInTicks; set
		{
		rowSizeInTicks = value;
		settingsChanged?.Invoke(TPOChartSettingsChangesType.RequireRedraw);	}	}
	/// <summary>
	/// Stores the synchronization flag and raises RequireRedraw on every assignment.
	/// </summary>
	public bool SynhronizeVolumeAnalysisCustomeStepWithTPOCustomeStep { get => synchronizeVolumeAnalysisCustomStep; set
		{
		synchronizeVolumeAnalysisCustomStep = value;
		settingsChanged?.Invoke(TPOChartSettingsChangesType.RequireRedraw);	}	}

	/// <summary>
	/// These readonly fields cannot be pointed at other instances after construction, but the
	/// objects they refer to can still be changed.
	/// </summary>
	public readonly VolumeProfileContentSettings VolumeProfileContentSettings;
	public readonly VolumeProfileFootprint VolumeProfileFootprint;
	/// <summary>
	/// The one private callback that every notifying setter invokes with ?.Invoke, so while nothing
	/// is attached, setters just store their values.
	/// </summary>
	private Action<TPOChartSettingsChangesType> settingsChanged;
	private bool profileRowFormatFlag;
    private bool profileRowAlignmentFlag;
    private NativeAlignment profileRowAlignment;
    /// <summary>
    /// A public System.Drawing StringFormat field; StringFormat implements IDisposable.
    /// </summary>
    public StringFormat profileRowStringFormat ;
    #endregion
}
