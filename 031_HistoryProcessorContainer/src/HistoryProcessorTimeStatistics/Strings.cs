namespace HistoryProcessorTimeStatistics;

/// <summary>
/// Identifiers and thumbprints used by FileChecker, plus the text of exception messages. The
/// thumbprints are compared against upper-cased certificate thumbprints.
/// </summary>
internal static class Strings
{
    #region History Processor (US60E)

    /// <summary> US60E </summary>
    internal static string US60E => $"{nameof(US60E)}.dll";

    #endregion History Processor (US60E)

    #region US Securities
    
    /// <summary> 7F 76 9C 86 C0 92 18 FF E7 32 F8 C6 80 43 AB 8F 5D D1 E4 1E </summary>
    internal static string USMarkets => "7F769C86C09218FFE732F8C68043AB8F5DD1E41E";
    
    /// <summary> D2 CA 1D BB 54 8C 21 3E 81 47 DF 35 3D 28 71 AA </summary>
    internal static string USSecurities => "D2CA1DBB548C213E8147DF353D2871AA";
    
    /// <summary>
    /// nameof yields the identifier text itself, so renaming one of these members changes which
    /// file names FileChecker accepts.
    /// </summary>
    internal static string US => nameof(US);
    
    internal static string USS => nameof(USS);
    
    internal static string USSE => nameof(USSE);
    
    internal static string USSEC => nameof(USSEC);

    #endregion US Securities

    #region Error Message

    /// <summary> HistoryHolder cannot be null. </summary>
    internal const string HistoryHolder = "HistoryHolder cannot be null.";
    
    /// <summary> History cannot be null. </summary>
    internal const string History = "History cannot be null.";

    /// <summary> Receiving HistoryAggregationTimeStatistics period </summary>
    internal const string ReceivingPeriod = "Receiving HistoryAggregationTimeStatistics period ";

    /// <summary> cannot be greater than processed bars period </summary>
    internal const string ImpossibleConvertingLargerPeriod = " cannot be greater than processed bars period ";

    /// <summary> Proccessed HistoryAggregation should be HistoryAggregationTick or HistoryAggregationTimeStatistics but was </summary>
    internal const string ProcessedAggregationFormat = "Proccessed HistoryAggregation should be HistoryAggregationTick or HistoryAggregationTimeStatistics but was ";
    
    /// <summary> Incoming aggregation should be of the HistoryAggregationBar type but was </summary>
    internal const string InvalidAggregationFormat = "Incoming aggregation should be of the HistoryAggregationBar type but was ";

    /// <summary> Please set </summary>
    internal const string PleaseSet = "Please set ";

    /// <summary> basePeriod property to some value and try again </summary>
    internal const string BasePeriodProperty = " basePeriod property to some value and try again";

    #endregion Error Message

    /// <summary> Result or resultSignal: 0x800B0109 (-2146762487) </summary>
    internal const int UntrustedRoot = -2146762487;
}
