using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.TPO;

/// <summary>
/// Settings for TPO chart
/// </summary>
public partial class TPOChartSettings : ICustomizable, IThemeChanged
{
    /// <summary>
    /// Gets or sets InitialBalanceExtension4BottomLineStyle
    /// </summary>
    public LineStyle InitialBalanceExtension4BottomLineStyle { get => this.initialBalanceExtension4BottomLineStyle; set => this.initialBalanceExtension4BottomLineStyle = value; }

    /// <summary>
    /// Gets or sets InitialBalanceExtension4BottomLineWidth
    /// </summary>
    public int InitialBalanceExtension4BottomLineWidth { get => this.initialBalanceExtension4BottomLineWidth; set => this.initialBalanceExtension4BottomLineWidth = value; }

    /// <summary>
    /// Gets or sets ShowOpenMarkers
    /// </summary>
    public bool ShowOpenMarkers
    {
        get => this.showOpenMarker;
        // Assigning always raises a redraw request, even when the new value equals the current
        // one, so repeated sets each trigger a redraw.
        set
        {
            this.showOpenMarker = value;
            // The null-conditional call makes this a plain field store while no change callback is
            // attached; the value is kept and the next draw picks it up.
            this.settingsChanged?.Invoke(TPOChartSettingsChangesType.RequireRedraw);
        }
    }

    /// <summary>
    /// Gets or sets OpenMarkerColor
    /// </summary>
    public ColorResource OpenMarkerColor { get => this.openMarkerColor; set => this.openMarkerColor = value; }

    /// <summary>
    /// Gets or sets OpenMarkerBorderColor
    /// </summary>
    public ColorResource OpenMarkerBorderColor { get => this.openMarkerBorderColor; set => this.openMarkerBorderColor = value; }

    /// <summary>
    /// Gets or sets OpenMarkersType
    /// </summary>
    public TPOChartMarkerType OpenMarkersType
    {
        get => this.openMarkerType;
        // Shape changes alter what is painted, so they request a redraw; the open colours above do
        // not, and take effect only on a later redraw.
        set
        {
            this.openMarkerType = value;
            this.settingsChanged?.Invoke(TPOChartSettingsChangesType.RequireRedraw);
        }
    }

    /// <summary>
    /// Gets or sets OpenMarkersDrawLinesMode
    /// </summary>
    public TPODrawLinesMode OpenMarkersDrawLinesMode
    {
        get => this.openMarkersDrawLinesMode;
        // Extension-line mode changes request a redraw, but the extension colour, style and width
        // setters below store silently and need some other redraw to show.
        set
        {
            this.openMarkersDrawLinesMode = value;
            this.settingsChanged?.Invoke(TPOChartSettingsChangesType.RequireRedraw);
        }
    }

    /// <summary>
    /// Gets or sets ExtendOpenMarkersColor
    /// </summary>
    public ColorResource ExtendOpenMarkersColor { get => this.extendOpenMarkersColor; set => this.extendOpenMarkersColor = value; }

    /// <summary>
    /// Gets or sets ExtendOpenMarkersLineStyle
    /// </summary>
    public LineStyle ExtendOpenMarkersLineStyle { get => this.extendOpenMarkersLineStyle; set => this.extendOpenMarkersLineStyle = value; }

    /// <summary>
    /// Gets or sets ExtendOpenMarkersLineWidth
    /// </summary>
    public int ExtendOpenMarkersLineWidth { get => this.extendOpenMarkersLineWidth; set => this.extendOpenMarkersLineWidth = value; }


    /// <summary>
    /// Gets or sets ShowCloseMarkers
    /// </summary>
    public bool ShowCloseMarkers
    {
        get => this.showCloseMarker;
        // Mirrors the open-marker toggle: every assignment requests a redraw whether or not the
        // value changed.
        set
        {
            this.showCloseMarker = value;
            // The store happens before the callback, so a handler reading ShowCloseMarkers already
            // sees the new value.
            this.settingsChanged?.Invoke(TPOChartSettingsChangesType.RequireRedraw);
        }
    }

    /// <summary>
    /// Gets or sets CloseMarkerColor
    /// </summary>
    public ColorResource CloseMarkerColor { get => this.closeMarkerColor; set => this.closeMarkerColor = value; }

    /// <summary>
    /// Gets or sets CloseMarkerBorderColor
    /// </summary>
    public ColorResource CloseMarkerBorderColor { get => this.closeMarkerBorderColor; set => this.closeMarkerBorderColor = value; }

    /// <summary>
    /// Gets or sets CloseMarkersType
    /// </summary>
    public TPOChartMarkerType CloseMarkersType
    {
        get => this.closeMarkerType;
        // Close-marker colours do not request a redraw; only the shape and line mode setters here
        // and below do.
        set
        {
            this.closeMarkerType = value;
            this.settingsChanged?.Invoke(TPOChartSettingsChangesType.RequireRedraw);
        }
    }

    /// <summary>
    /// Gets or sets CloseMarkersDrawLinesMode
    /// </summary>
    public TPODrawLinesMode CloseMarkersDrawLinesMode
    {
        get => this.closeMarkersDrawLinesMode;
        // The callback receives only the change kind, not which property changed, so a handler
        // cannot tell open from close line-mode changes.
        set
        {
            this.closeMarkersDrawLinesMode = value;
            this.settingsChanged?.Invoke(TPOChartSettingsChangesType.RequireRedraw);
        }
    }

    /// <summary>
    /// Gets or sets ExtendCloseMarkersColor
    /// </summary>
    public ColorResource ExtendCloseMarkersColor { get => this.extendCloseMarkersColor; set => this.extendCloseMarkersColor = value; }

    /// <summary>
    /// Gets or sets ExtendCloseMarkersLineStyle
    /// </summary>
    public LineStyle ExtendCloseMarkersLineStyle { get => this.extendCloseMarkersLineStyle; set => this.extendCloseMarkersLineStyle = value; }

    /// <summary>
    /// Gets or sets ExtendCloseMarkersLineWidth
    /// </summary>
    public int ExtendCloseMarkersLineWidth { get => this.extendCloseMarkersLineWidth; set => this.extendCloseMarkersLineWidth = value; }


    /// <summary>
    /// Gets or sets EachBarMarkerOpenColor
    /// </summary>
    public ColorResource EachBarMarkerOpenColor { get => this.eachBarMarkerOpenColor; set => this.eachBarMarkerOpenColor = value; }

    /// <summary>
    /// Gets or sets EachBarMarkerCloseColor
    /// </summary>
    public ColorResource EachBarMarkerCloseColor { get => this.eachBarMarkerCloseColor; set => this.eachBarMarkerCloseColor = value; }

    /// <summary>
    /// Gets or sets EachBarMarkerHalfBackColor
    /// </summary>
    public ColorResource EachBarMarkerHalfBackColor { get => this.eachBarMarkerHalfBackColor; set => this.eachBarMarkerHalfBackColor = value; }

    /// <summary>
    /// Gets or sets EachBarMarkerOpenBorderColor
    /// </summary>
    public ColorResource EachBarMarkerOpenBorderColor { get => this.eachBarMarkerOpenBorderColor; set => this.eachBarMarkerOpenBorderColor = value; }

    /// <summary>
    /// Gets or sets EachBarMarkerCloseBorderColor
    /// </summary>
    public ColorResource EachBarMarkerCloseBorderColor { get => this.eachBarMarkerCloseBorderColor; set => this.eachBarMarkerCloseBorderColor = value; }

    /// <summary>
    /// Gets or sets EachBarMarkerHalfBackBorderColor
    /// </summary>
    public ColorResource EachBarMarkerHalfBackBorderColor { get => this.eachBarMarkerHalfBackBorderColor; set => this.eachBarMarkerHalfBackBorderColor = value; }

    /// <summary>
    /// Gets or sets EachBarMarkersType
    /// </summary>
    public TPOChartMarkerType EachBarMarkersType
    {
        get => this.showMarkerOnEachBarShape;
        // This is the only per-bar setter that requests a redraw; the per-bar fill and border
        // colours above are plain stores.
        set
        {
            this.showMarkerOnEachBarShape = value;
            // The field is written first and the redraw is requested afterwards, so the redraw
            // sees the new marker type.
            this.settingsChanged?.Invoke(TPOChartSettingsChangesType.RequireRedraw);
        }
    }

    /// <summary>
    /// Gets or sets VAPositionType
    /// </summary>
    public TPOChartVAProfilePosition VAPositionType { get => this.showMarkerOnEachBarPosition; set => this.showMarkerOnEachBarPosition = value; }

    /// <summary>
    /// Gets or sets VAWidthPercentage
    /// </summary>
    public int VAWidthPercentage { get => this.vaWidthPercentage; set => this.vaWidthPercentage = value; }
}
