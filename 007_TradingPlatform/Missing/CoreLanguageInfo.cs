// Chart centre: stand-in for the hidden string holder CoreLanguageInfo the chart files read (its texts are absent):
// each member returns a marker made from its own name; no text is guessed.
internal static class CoreLanguageInfo
{
    public const string AddIndicatorErrorMsg = "{CoreLanguageInfo.AddIndicatorErrorMsg}";
    public const string IndicatorNotFound = "{CoreLanguageInfo.IndicatorNotFound}";
    public const string LimitedIndicatorsMsg = "{CoreLanguageInfo.LimitedIndicatorsMsg}";
    public const string LimitedIndicatorsMsg_V2 = "{CoreLanguageInfo.LimitedIndicatorsMsg_V2}";
    public const string YouAreNotAllowedToAddIndicator = "{CoreLanguageInfo.YouAreNotAllowedToAddIndicator}";
    public const string YouAreNotAllowedToAddIndicator_Fit = "{CoreLanguageInfo.YouAreNotAllowedToAddIndicator_Fit}";
    public const string YouAreNotAllowedToAddIndicator_NoLoc = "{CoreLanguageInfo.YouAreNotAllowedToAddIndicator_NoLoc}";
    public const string YouAreNotAllowedToAddIndicator_Quis = "{CoreLanguageInfo.YouAreNotAllowedToAddIndicator_Quis}";
}
