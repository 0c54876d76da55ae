/*
 * Holds one parsed CSV row of instrument data, with Name attributes mapping CSV columns to
 * properties. Setters for columns that repeat across rows send values through a static intern
 * table, so equal strings share one instance. The loader clears that table once parsing ends.
 */
using System.Collections.Concurrent;
using CsvHelper.Configuration.Attributes;

namespace QUAREVIAVendor;

public class SymbolSearchInfoFtp
{
    internal static void ReleaseSharedFieldValues()
    {
        sharedFieldValues.Clear();
    }

    /// <summary>
    /// Uses ordinal comparison, so only exactly equal strings share an instance. The table grows
    /// for the whole load until ReleaseSharedFieldValues clears it.
    /// </summary>
    static readonly ConcurrentDictionary<string, string> sharedFieldValues = new(StringComparer.Ordinal);

    /// <summary>
    /// Returns null and empty values as they are. Any other value comes back as the first instance
    /// stored for it, so equal values from many rows point at one string.
    /// </summary>
    static string Shared(string value)
    {
        if (string.IsNullOrEmpty(value))
        {
            return value;
        }

        return sharedFieldValues.GetOrAdd(value, value);
    }

    [Name("OperatingMIC")]
    public string OperatingMIC
    {
        get => this.operatingMIC;
        set => this.operatingMIC = Shared(value);
    }

    /// <summary>
    /// Blank or whitespace MICs map to "_", the key that FtpFilesFriendlyNamesMap uses for
    /// instruments without a code.
    /// </summary>
    public string ExchangeName => string.IsNullOrWhiteSpace(this.OperatingMIC) ? "_" : this.OperatingMIC;

    [Name("TechnicalType")]
    public string Type
    {
        get => this.type;
        set => this.type = Shared(value);
    }

    [Name("BusinessSubType")]
    public string SubType
    {
        get => this.subType;
        set => this.subType = Shared(value);
    }

    public string QUAREVIAShortSymbol { get; private set; }

    [Name("QUAREVIASymbol")]
    public string QUAREVIAFullSymbol
    {
        get => this.quareviaFullSymbol;
        set
        {
            this.quareviaFullSymbol = value;

            // Keeps the text after the last dot: "AB.CD.EF" gives "EF", a value with no dot is
            // used whole, and a trailing dot gives an empty short symbol.
            var splitIndex = this.quareviaFullSymbol.LastIndexOf(".");
            this.QUAREVIAShortSymbol = splitIndex >= 0 && splitIndex < this.quareviaFullSymbol.Length ? this.quareviaFullSymbol.Substring(splitIndex + 1) : this.quareviaFullSymbol;
        }
    }

    [Name("Description")]
    public string Description { get; set; }

    /// <summary>
    /// These tokens and empty text become null instead of failing the date conversion.
    /// </summary>
    [Name("ExpirationDateTime"), NullValues("None", "none", "Null", "null", "", "\0")]
    public DateTime? ExpirationDate { get; set; }

    [Name("Underlying")]
    public string Underlying
    {
        get => this.underlying;
        set => this.underlying = Shared(value);
    }

    [Name("QUAREVIASeries")]
    public string Series
    {
        get => this.series;
        set => this.series = Shared(value);
    }

    private string operatingMIC;
    private string type;
    private string subType;
    private string quareviaFullSymbol;
    private string underlying;
    private string series;
}
