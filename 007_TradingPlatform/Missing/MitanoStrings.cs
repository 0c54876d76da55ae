// Chart centre: stand-in for the hidden string holder MitanoStrings the chart files read (its texts are absent):
// each member returns a marker made from its own name; no text is guessed.
internal static class MitanoStrings
{
    public static string GenericDataSeriesRenderer_KnownUpDownLabel_GetDown(params object[] args) => "{MitanoStrings.GenericDataSeriesRenderer_KnownUpDownLabel_GetDown}";
    public static string GenericDataSeriesRenderer_KnownUpDownLabel_GetUp(params object[] args) => "{MitanoStrings.GenericDataSeriesRenderer_KnownUpDownLabel_GetUp}";
    public static string GenericSecondPriceLineSeriesRenderer_ProvideSettings_GetSolidLineColor(params object[] args) => "{MitanoStrings.GenericSecondPriceLineSeriesRenderer_ProvideSettings_GetSolidLineColor}";
    public static string GenericSecondPriceLineSeriesRenderer_ProvideSettings_GetSolidLineWidth(params object[] args) => "{MitanoStrings.GenericSecondPriceLineSeriesRenderer_ProvideSettings_GetSolidLineWidth}";
    public static string GenericSecondPriceLineSeriesRenderer_ProvideSettings_GetSolidLineWidthText(params object[] args) => "{MitanoStrings.GenericSecondPriceLineSeriesRenderer_ProvideSettings_GetSolidLineWidthText}";
    public static string GenericSecondPriceLineSeriesRenderer_ProvideSettings_GetSolidPriceBrushColor(params object[] args) => "{MitanoStrings.GenericSecondPriceLineSeriesRenderer_ProvideSettings_GetSolidPriceBrushColor}";
    public static string LineSeriesRenderer_KnownUpDownLabel_GetAsk(params object[] args) => "{MitanoStrings.LineSeriesRenderer_KnownUpDownLabel_GetAsk}";
    public static string LineSeriesRenderer_KnownUpDownLabel_GetBid(params object[] args) => "{MitanoStrings.LineSeriesRenderer_KnownUpDownLabel_GetBid}";
    public static string PF_BaseRenderer_KnownKeys_GetIsReversal(params object[] args) => "{MitanoStrings.PF_BaseRenderer_KnownKeys_GetIsReversal}";
    public static string PF_BaseRenderer_KnownKeys_GetRevCnt(params object[] args) => "{MitanoStrings.PF_BaseRenderer_KnownKeys_GetRevCnt}";
    public static string PF_BaseRenderer_KnownKeys_KValue(params object[] args) => "{MitanoStrings.PF_BaseRenderer_KnownKeys_KValue}";
    public static string PF_LineSeriesRenderer_BRISCP_KnownCategories_Aggregation(params object[] args) => "{MitanoStrings.PF_LineSeriesRenderer_BRISCP_KnownCategories_Aggregation}";
    public static string PF_LineSeriesRenderer_BRISCP_KnownCategories_General(params object[] args) => "{MitanoStrings.PF_LineSeriesRenderer_BRISCP_KnownCategories_General}";
    public static string PF_LineSeriesRenderer_BRISCP_KnownCategories_Style(params object[] args) => "{MitanoStrings.PF_LineSeriesRenderer_BRISCP_KnownCategories_Style}";
    public static string PF_LineSeriesRenderer_BRISCP_KnownProperty_GetValue(params object[] args) => "{MitanoStrings.PF_LineSeriesRenderer_BRISCP_KnownProperty_GetValue}";
    public static string PF_LineSeriesRenderer_BRISCP_KnownProperty_gColor(params object[] args) => "{MitanoStrings.PF_LineSeriesRenderer_BRISCP_KnownProperty_gColor}";
    public static string PF_LineSeriesRenderer_BRISCP_KnownProperty_gColorBidAsk(params object[] args) => "{MitanoStrings.PF_LineSeriesRenderer_BRISCP_KnownProperty_gColorBidAsk}";
    public static string PF_LineSeriesRenderer_BRISCP_KnownProperty_gColorBody(params object[] args) => "{MitanoStrings.PF_LineSeriesRenderer_BRISCP_KnownProperty_gColorBody}";
    public static string PF_LineSeriesRenderer_BRISCP_KnownProperty_gColorBorders(params object[] args) => "{MitanoStrings.PF_LineSeriesRenderer_BRISCP_KnownProperty_gColorBorders}";
    public static string PF_LineSeriesRenderer_BRISCP_KnownProperty_gColorBordersText(params object[] args) => "{MitanoStrings.PF_LineSeriesRenderer_BRISCP_KnownProperty_gColorBordersText}";
    public static string PF_LineSeriesRenderer_BRISCP_KnownProperty_gColorHighLow(params object[] args) => "{MitanoStrings.PF_LineSeriesRenderer_BRISCP_KnownProperty_gColorHighLow}";
    public static string PF_LineSeriesRenderer_BRISCP_KnownProperty_gColorMinMax(params object[] args) => "{MitanoStrings.PF_LineSeriesRenderer_BRISCP_KnownProperty_gColorMinMax}";
    public static string PF_LineSeriesRenderer_BRISCP_KnownProperty_gColorOLast(params object[] args) => "{MitanoStrings.PF_LineSeriesRenderer_BRISCP_KnownProperty_gColorOLast}";
    public static string PF_LineSeriesRenderer_BRISCP_KnownProperty_gColorWicks(params object[] args) => "{MitanoStrings.PF_LineSeriesRenderer_BRISCP_KnownProperty_gColorWicks}";
    public static string PF_LineSeriesRenderer_BRISCP_KnownProperty_gColorWicksText(params object[] args) => "{MitanoStrings.PF_LineSeriesRenderer_BRISCP_KnownProperty_gColorWicksText}";
    public static string PF_LineSeriesRenderer_BRISCP_KnownProperty_gColors(params object[] args) => "{MitanoStrings.PF_LineSeriesRenderer_BRISCP_KnownProperty_gColors}";
    public static string PF_LineSeriesRenderer_BRISCP_KnownProperty_gShow(params object[] args) => "{MitanoStrings.PF_LineSeriesRenderer_BRISCP_KnownProperty_gShow}";
    public static string PF_LineSeriesRenderer_BRISCP_KnownProperty_gStyle(params object[] args) => "{MitanoStrings.PF_LineSeriesRenderer_BRISCP_KnownProperty_gStyle}";
}
