// VWAP: the members the VWAP line renderer (VwapDataRenderer) and the VWAP drawing
// (CustomVwapDataCacheTool, VwapToolView) read from the settings under other names.
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.VolumeAnalysisRenderers.VWAPRenreder
{
    public partial class VwapRendererSettings
    {
        /// <summary>The enabled deviation bands by id.</summary>
        internal IDictionary<int, Deviation> EnabledDeviationsMap => this.EnabledDeviations.ToDictionary(d => d.Id);

        internal Pen LineVwapPen => this.VwapLinePen;
        internal Pen LineVwapUpPen => this.VwapPositiveLinePen;
        internal Pen LineVwapDownPen => this.VwapNegativeLinePen;
        internal Pen LinePermissibleDeviations => this.MPDDeviationLinePen;
        internal SolidBrush LineBrush => this.VwapLineBrush;
        internal SolidBrush UpBrush => this.VwapPositiveLineBrush;
        internal SolidBrush DownBrush => this.VwapNegativeLineBrush;

        /// <summary>The pen of the VWAP line (a drawing gives its own, so the drawing and its line share one stroke).</summary>
        internal Pen 낒넄낽
        {
            get => this.VwapLinePen;
            set => this.VwapLinePen = value;
        }

        // the setting names the ladder's VWAP drops from its appearance list: the deviation line is this
        // generation's; no item here carries the other three (markers)
        internal const string LINE_STANDARD_DEVIATION = SettingNames.STD_DEVIATION_LINE_SI;
        internal const string COLOR_SMB = "{VwapRendererSettings.COLOR_SMB}";
        internal const string COLOR_WORKING_TIME = "{VwapRendererSettings.COLOR_WORKING_TIME}";
        internal const string TAG_LINE_COLOR_COMMON = "{VwapRendererSettings.TAG_LINE_COLOR_COMMON}";

        /// <summary>The settings a VWAP settings dialog shows (the ladder's VWAP appearance).</summary>
        internal IList<SettingItem> ShowSettingsDialog() => this.Settings;

        /// <summary>The general group (period, data and price types, calculation).</summary>
        internal IList<SettingItem> 납() => this.SuiBaseGroup();

        /// <summary>The deviation bands group.</summary>
        internal IList<SettingItem> 냂() => this.SuiVwapDeviationsGroup();

        /// <summary>The extra group (sessions, markers, labels, alerts).</summary>
        internal IList<SettingItem> 낤() => this.SuiExtraSettingsGroup();
    }
}
