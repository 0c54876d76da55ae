/*
 * Talks to a remote screening HTTP service. It downloads a configuration of instrument categories
 * and data points, turns it into screener operands for a picker, and translates screener
 * expression lists into JSON filter requests whose snapshot replies are returned to the caller.
 * Construction puts Basic or Bearer authorization on the shared HttpClient, picks institutional or
 * retail hosts through one flag, and registers a fixed table of extra columns keyed by data point
 * signature. The instruments and availableDataPoints dictionaries are filled by
 * ProcessInstrumentsResponse and read by GetInstrumentsOperands and the screening method, so a
 * configuration must be processed before operands are listed. Exceptions inside the GET and POST
 * helpers are logged and come back as null results.
 */
using System.Globalization;
using System.Net.Http.Headers;
using DxFeedVendor.Models;
using DxFeedVendor.Models.ScreenerRequest;
using Newtonsoft.Json;
using ScreenerDataModelsLibrary.Enums;
using ScreenerDataModelsLibrary.Models.ScreenerOperands;
using TradingPlatform.BusinessLayer;

namespace DxFeedVendor.DataRepository;

/// <summary>
/// A class to fetch stock market screening (scanning) data from dxFeed's screener.
/// Use the <see cref="DxFeedScreenerDataRepository(string, string, bool)"/> overload for institutional data, <see cref="DxFeedScreenerDataRepository(string, bool)"/> overload for retail data.
/// </summary>
internal class DxFeedScreenerDataRepository : IDisposable
{
    #region Constants

    /// <summary>
    /// Operand name of the symbol filter whose Symbols parameter feeds the Title selector. It is
    /// also the Group value stamped on every parameter object built in this class.
    /// </summary>
    private const string UNDERLYING = "UNDERLYING";

    /// <summary>
    /// Group labels for operands. DESCRIPTIVE groups the symbol and instrument type operands as
    /// well as the DESCRIPTIVE_xx columns; each of the others groups its own column family.
    /// </summary>
    private const string DESCRIPTIVE = "Descriptive";

    private const string PRICE = "Price";

    private const string VOLUME = "Volume";

    private const string VOLATILITY = "Volatility";

    private const string FUNDAMENTAL = "Fundamental";

    private const string TECHNICAL_INDICATOR = "Technical Indicator";

    /// <summary>
    /// Used three ways: as the category name looked up in the server configuration, as the left
    /// operand name that produces a Type selector, and as InstrumentCategory in every screening
    /// request.
    /// </summary>
    private const string INSTRUMENT_TYPE = "Instrument type";

    /// <summary>
    /// Display texts of the sector and industry selectors. GetParameterSelectorItemObjectValue
    /// compares a parameter name against these exact strings to decide which code table to use.
    /// </summary>
    private const string MORNINGSTAR_SECTOR_CODE = "Morningstar Sector Code";

    private const string MORNINGSTAR_INDUSTRY_CODE = "Morningstar Industry Code";

    /// <summary>
    /// Descriptions that tell apart the two variants of each paired column, which share one title
    /// and differ only in their parameters.
    /// </summary>
    private const string BY_CANDLE_COUNT = "By candle count";

    private const string BY_TIME_PERIOD = "By time period";

    /// <summary>
    /// Configuration endpoints. isInstitutional picks one of each pair here and for the snapshot
    /// endpoints below.
    /// </summary>
    private const string INSTRUMENTS_URL_INSTITUTIONAL = "https://rosso.dxfeed.com/scan/equity/api/config";

    private const string INSTRUMENTS_URL_RETAIL = "https://valpolicella.dxfeed.com/scan/equity/api/config";

    /// <summary>
    /// Snapshot endpoints that receive the POSTed screening request.
    /// </summary>
    private const string SCREENER_URL_INSTITUTIONAL = "https://rosso.dxfeed.com/scan/equity/api/scanner/snapshot";

    private const string SCREENER_URL_RETAIL = "https://valpolicella.dxfeed.com/scan/equity/api/scanner/snapshot";

    /// <summary>
    /// Default SnapshotSize, the number of rows asked for in one request.
    /// </summary>
    private const int DEFAULT_SNAPSHOT_SIZE = 100;

    #endregion

    #region Members

    /// <summary>
    /// Server instrument categories keyed by Name. It stays null until a configuration reply is
    /// processed, and each reply replaces it wholesale.
    /// </summary>
    private Dictionary<string, Instrumental.InstrumentCategory> instruments;

    /// <summary>
    /// Server data points keyed by Signature. This lookup decides which local columns are offered
    /// and how an operand name maps to the expression name sent to the server.
    /// </summary>
    private Dictionary<string, Instrumental.DataPoint> availableDataPoints;

    /// <summary>
    /// Locally defined columns keyed by the same signature strings the server uses. It is filled
    /// once in the shared constructor and only read afterwards, until Dispose clears it.
    /// </summary>
    private readonly Dictionary<string, QScreenerOperand> availableColumns;

    /// <summary>
    /// One client for every request, so the authorization header set by a public constructor
    /// applies to both the configuration GET and the snapshot POST.
    /// </summary>
    private readonly HttpClient client;

    /// <summary>
    /// True selects the institutional hosts and false the retail hosts, for both endpoints alike.
    /// </summary>
    private readonly bool isInstitutional;

    #endregion

    #region Properties

    /// <summary>
    /// Expression-bodied, so a new dictionary is built on each read. The keys are the selector
    /// values the sector filter offers, and the values are what GetParameterSelectorItemObjectValue
    /// returns for them.
    /// </summary>
    private IDictionary<string, string> morningstarSectorCodes => new Dictionary<string, string>
    {
        { "0", "ENERGY" },
        { "1", "BASIC_MATERIALS" },
        { "2", "CONSUMER_CYCLICAL" },
        { "3", "FINANCIAL_SERVICES" },
        { "4", "REAL_ESTATE" },
        { "5", "CONSUMER_DEFENSIVE" },
        { "6", "HEALTHCARE" },
        { "7", "UTILITIES" },
        { "8", "COMMUNICATION_SERVICES" },
        { "9", "INDUSTRIALS" },
        { "10", "TECHNOLOGY" },
    };

    /// <summary>
    /// Default of the DESCRIPTIVE_01 selector; it is also the first entry of the variant list
    /// below.
    /// </summary>
    private readonly string underlyingVolatilityScreenColumnsTimePeriodParameterDefaultValue = "D30";

    /// <summary>
    /// Variant values of the DESCRIPTIVE_01 selector, each used unchanged as both value and display
    /// text.
    /// </summary>
    private readonly string[] underlyingVolatilityScreenColumnsTimePeriodParameterDefaultValues =
    [
        "D30", "D2", "D5", "D10", "D20", "W4", "W3", "W2", "W1", "D1", "M1", "M6", "Y1", "Y2", "Q1", "Q3", "NDAY"
    ];

    /// <summary>
    /// Default of the DESCRIPTIVE_02 selector, equal to the first of its two variants.
    /// </summary>
    private readonly string typesWithTickTitleDefaultValue = "Tick";

    private readonly string[] expressionOperatorsTitleSelectorVariantValues = ["Tick", "TickTime"];

    /// <summary>
    /// Default sector key, the first key of morningstarSectorCodes.
    /// </summary>
    private readonly string morningstarSectorCodeTitleSelectorDefaultValue =
        "0";

    /// <summary>
    /// Default industry key, the first key of morningstarIndustryCodes.
    /// </summary>
    private readonly string morningstarIndustryCodeTitleSelectorDefaultValue = "INDUSTRY_001";

    /// <summary>
    /// Industry keys INDUSTRY_001 through INDUSTRY_145, each used as a selector value, with their
    /// display texts. Unlike the sector table this is a field initializer, built once per instance
    /// and shared by the industry column and GetParameterSelectorItemObjectValue.
    /// </summary>
    private IDictionary<string, string> morningstarIndustryCodes = new Dictionary<string, string>
    {
        ["INDUSTRY_001"] = "Industry 001",
        ["INDUSTRY_002"] = "Industry 002",
        ["INDUSTRY_003"] = "Industry 003",
        ["INDUSTRY_004"] = "Industry 004",
        ["INDUSTRY_005"] = "Industry 005",
        ["INDUSTRY_006"] = "Industry 006",
        ["INDUSTRY_007"] = "Industry 007",
        ["INDUSTRY_008"] = "Industry 008",
        ["INDUSTRY_009"] = "Industry 009",
        ["INDUSTRY_010"] = "Industry 010",
        ["INDUSTRY_011"] = "Industry 011",
        ["INDUSTRY_012"] = "Industry 012",
        ["INDUSTRY_013"] = "Industry 013",
        ["INDUSTRY_014"] = "Industry 014",
        ["INDUSTRY_015"] = "Industry 015",
        ["INDUSTRY_016"] = "Industry 016",
        ["INDUSTRY_017"] = "Industry 017",
        ["INDUSTRY_018"] = "Industry 018",
        ["INDUSTRY_019"] = "Industry 019",
        ["INDUSTRY_020"] = "Industry 020",
        ["INDUSTRY_021"] = "Industry 021",
        ["INDUSTRY_022"] = "Industry 022",
        ["INDUSTRY_023"] = "Industry 023",
        ["INDUSTRY_024"] = "Industry 024",
        ["INDUSTRY_025"] = "Industry 025",
        ["INDUSTRY_026"] = "Industry 026",
        ["INDUSTRY_027"] = "Industry 027",
        ["INDUSTRY_028"] = "Industry 028",
        ["INDUSTRY_029"] = "Industry 029",
        ["INDUSTRY_030"] = "Industry 030",
        ["INDUSTRY_031"] = "Industry 031",
        ["INDUSTRY_032"] = "Industry 032",
        ["INDUSTRY_033"] = "Industry 033",
        ["INDUSTRY_034"] = "Industry 034",
        ["INDUSTRY_035"] = "Industry 035",
        ["INDUSTRY_036"] = "Industry 036",
        ["INDUSTRY_037"] = "Industry 037",
        ["INDUSTRY_038"] = "Industry 038",
        ["INDUSTRY_039"] = "Industry 039",
        ["INDUSTRY_040"] = "Industry 040",
        ["INDUSTRY_041"] = "Industry 041",
        ["INDUSTRY_042"] = "Industry 042",
        ["INDUSTRY_043"] = "Industry 043",
        ["INDUSTRY_044"] = "Industry 044",
        ["INDUSTRY_045"] = "Industry 045",
        ["INDUSTRY_046"] = "Industry 046",
        ["INDUSTRY_047"] = "Industry 047",
        ["INDUSTRY_048"] = "Industry 048",
        ["INDUSTRY_049"] = "Industry 049",
        ["INDUSTRY_050"] = "Industry 050",
        ["INDUSTRY_051"] = "Industry 051",
        ["INDUSTRY_052"] = "Industry 052",
        ["INDUSTRY_053"] = "Industry 053",
        ["INDUSTRY_054"] = "Industry 054",
        ["INDUSTRY_055"] = "Industry 055",
        ["INDUSTRY_056"] = "Industry 056",
        ["INDUSTRY_057"] = "Industry 057",
        ["INDUSTRY_058"] = "Industry 058",
        ["INDUSTRY_059"] = "Industry 059",
        ["INDUSTRY_060"] = "Industry 060",
        ["INDUSTRY_061"] = "Industry 061",
        ["INDUSTRY_062"] = "Industry 062",
        ["INDUSTRY_063"] = "Industry 063",
        ["INDUSTRY_064"] = "Industry 064",
        ["INDUSTRY_065"] = "Industry 065",
        ["INDUSTRY_066"] = "Industry 066",
        ["INDUSTRY_067"] = "Industry 067",
        ["INDUSTRY_068"] = "Industry 068",
        ["INDUSTRY_069"] = "Industry 069",
        ["INDUSTRY_070"] = "Industry 070",
        ["INDUSTRY_071"] = "Industry 071",
        ["INDUSTRY_072"] = "Industry 072",
        ["INDUSTRY_073"] = "Industry 073",
        ["INDUSTRY_074"] = "Industry 074",
        ["INDUSTRY_075"] = "Industry 075",
        ["INDUSTRY_076"] = "Industry 076",
        ["INDUSTRY_077"] = "Industry 077",
        ["INDUSTRY_078"] = "Industry 078",
        ["INDUSTRY_079"] = "Industry 079",
        ["INDUSTRY_080"] = "Industry 080",
        ["INDUSTRY_081"] = "Industry 081",
        ["INDUSTRY_082"] = "Industry 082",
        ["INDUSTRY_083"] = "Industry 083",
        ["INDUSTRY_084"] = "Industry 084",
        ["INDUSTRY_085"] = "Industry 085",
        ["INDUSTRY_086"] = "Industry 086",
        ["INDUSTRY_087"] = "Industry 087",
        ["INDUSTRY_088"] = "Industry 088",
        ["INDUSTRY_089"] = "Industry 089",
        ["INDUSTRY_090"] = "Industry 090",
        ["INDUSTRY_091"] = "Industry 091",
        ["INDUSTRY_092"] = "Industry 092",
        ["INDUSTRY_093"] = "Industry 093",
        ["INDUSTRY_094"] = "Industry 094",
        ["INDUSTRY_095"] = "Industry 095",
        ["INDUSTRY_096"] = "Industry 096",
        ["INDUSTRY_097"] = "Industry 097",
        ["INDUSTRY_098"] = "Industry 098",
        ["INDUSTRY_099"] = "Industry 099",
        ["INDUSTRY_100"] = "Industry 100",
        ["INDUSTRY_101"] = "Industry 101",
        ["INDUSTRY_102"] = "Industry 102",
        ["INDUSTRY_103"] = "Industry 103",
        ["INDUSTRY_104"] = "Industry 104",
        ["INDUSTRY_105"] = "Industry 105",
        ["INDUSTRY_106"] = "Industry 106",
        ["INDUSTRY_107"] = "Industry 107",
        ["INDUSTRY_108"] = "Industry 108",
        ["INDUSTRY_109"] = "Industry 109",
        ["INDUSTRY_110"] = "Industry 110",
        ["INDUSTRY_111"] = "Industry 111",
        ["INDUSTRY_112"] = "Industry 112",
        ["INDUSTRY_113"] = "Industry 113",
        ["INDUSTRY_114"] = "Industry 114",
        ["INDUSTRY_115"] = "Industry 115",
        ["INDUSTRY_116"] = "Industry 116",
        ["INDUSTRY_117"] = "Industry 117",
        ["INDUSTRY_118"] = "Industry 118",
        ["INDUSTRY_119"] = "Industry 119",
        ["INDUSTRY_120"] = "Industry 120",
        ["INDUSTRY_121"] = "Industry 121",
        ["INDUSTRY_122"] = "Industry 122",
        ["INDUSTRY_123"] = "Industry 123",
        ["INDUSTRY_124"] = "Industry 124",
        ["INDUSTRY_125"] = "Industry 125",
        ["INDUSTRY_126"] = "Industry 126",
        ["INDUSTRY_127"] = "Industry 127",
        ["INDUSTRY_128"] = "Industry 128",
        ["INDUSTRY_129"] = "Industry 129",
        ["INDUSTRY_130"] = "Industry 130",
        ["INDUSTRY_131"] = "Industry 131",
        ["INDUSTRY_132"] = "Industry 132",
        ["INDUSTRY_133"] = "Industry 133",
        ["INDUSTRY_134"] = "Industry 134",
        ["INDUSTRY_135"] = "Industry 135",
        ["INDUSTRY_136"] = "Industry 136",
        ["INDUSTRY_137"] = "Industry 137",
        ["INDUSTRY_138"] = "Industry 138",
        ["INDUSTRY_139"] = "Industry 139",
        ["INDUSTRY_140"] = "Industry 140",
        ["INDUSTRY_141"] = "Industry 141",
        ["INDUSTRY_142"] = "Industry 142",
        ["INDUSTRY_143"] = "Industry 143",
        ["INDUSTRY_144"] = "Industry 144",
        ["INDUSTRY_145"] = "Industry 145"
    };

    #endregion

    #region Constructors

    /// <summary>
    /// Create a new instance of the repository class. Use this overload for working with institutional data.
    /// </summary>
    /// <param name="username">Your dxFeed username (actually, your e-mail address)</param>
    /// <param name="password">Your dxFeed password</param>
    /// <param name="isInstitutional">Whether the institutional servers are used</param>
    public DxFeedScreenerDataRepository(string username, string password, bool isInstitutional)
        : this(isInstitutional)
    {
        // Basic authentication sends the base64 form of username:password. For example, username a
        // and password b give "a:b", whose base64 text is YTpi. The bytes come from
        // Encoding.Default, so non-ASCII characters depend on that encoding.
        string base64Credentials = Convert.ToBase64String(
            System.Text.Encoding.Default.GetBytes($"{username}:{password}"));

        // Set on the default headers so every later call through the client carries the
        // credentials without per-request setup.
        client.DefaultRequestHeaders.Authorization =
            new AuthenticationHeaderValue("Basic", base64Credentials);
    }

    /// <summary>
    /// Create a new instance of the repository class. Use this overload for working with retail data.
    /// </summary>
    /// <param name="authToken">Your authentication token</param>
    /// <param name="isInstitutional">Whether the institutional servers are used</param>
    public DxFeedScreenerDataRepository(string authToken, bool isInstitutional)
        : this(isInstitutional)
    {
        client = new HttpClient();
        // The Bearer token is likewise attached to every later request made through the client.
        client.DefaultRequestHeaders.Authorization =
            new AuthenticationHeaderValue("Bearer", authToken);
    }

    /// <summary>
    /// A shared code for constructors that initializes things.
    /// </summary>
    private DxFeedScreenerDataRepository(bool isInstitutional)
    {
        // Stored first because every fetch method reads it to choose a host.
        this.isInstitutional = isInstitutional;

        client = new HttpClient();

        availableColumns = new Dictionary<string, QScreenerOperand>();

        // Runs in the constructor so the column table exists before any configuration is fetched.
        // It needs neither the network nor server data.
        InitAdditionalFilters();
    }

    #endregion

    #region Fetch instruments

    /// <summary>
    /// Call this method to fetch a list of instruments from the dxFeed's Scanner API. 
    /// </summary>
    /// <returns>list of <see cref="QScreenerOperand"/> objects</returns>
    /// <remarks>
    /// This method might throw an exception.
    /// Please wrap its call with a 'try-catch' block.
    /// </remarks>
    public async Task<IEnumerable<QScreenerOperand>> GetInstrumentsAsync()
    {
        // Downloads the configuration from the host chosen by isInstitutional. GetAsync logs any
        // failure and yields null instead of throwing.
        var serverResponse = await GetAsync<Instrumental.Response?>(isInstitutional ? INSTRUMENTS_URL_INSTITUTIONAL : INSTRUMENTS_URL_RETAIL);
        // Replaces both lookup dictionaries. This has to happen before GetInstrumentsOperands
        // runs, because that method reads them.
        ProcessInstrumentsResponse(serverResponse);
        // Returns a lazy iterator: operands are built only while the caller enumerates it, from
        // the dictionaries as they are at that moment.
        return GetInstrumentsOperands();
    }

    #endregion

    #region Fetch screening data

    /// <summary>
    /// A convenience method to get screened instruments in one batch.
    /// </summary>
    /// <param name="expressionList">array of <see cref="QScreenerExpressionList"/> objects</param>
    /// <param name="pageSize">number of symbols to fetch per request to the server</param>
    public async Task<IList<ScreenerResponse?>> GetScreenedInstrumentsAsync(QScreenerExpressionList[] expressionList,
        int pageSize = DEFAULT_SNAPSHOT_SIZE)
    {
        // Keeps only usable replies. A null reply, or one whose Entries is null, is dropped, so
        // the result can be shorter than the input and its positions need not line up with
        // expressionList.
        var results = new List<ScreenerResponse?>();

        foreach (var expressions in expressionList)
        {
            // Requests run one after another, each awaited before the next starts. When no
            // configuration is cached yet, the first call fetches it and the later ones reuse it.
            var result = await GetScreenedInstrumentsAsync(expressions, pageSize);
            if (result?.Entries != null)
            {
                results.Add(result);
            }
        }

        return results.ToList();
    }

    /// <summary>
    /// A convenience method to get screened instruments in one batch.
    /// </summary>
    /// <param name="expressionList">a <see cref="QScreenerExpressionList"/> object</param>
    /// <param name="pageSize">number of symbols to fetch per request to the server</param>
    public async Task<ScreenerResponse?> GetScreenedInstrumentsAsync(QScreenerExpressionList expressionList, int pageSize = DEFAULT_SNAPSHOT_SIZE)
    {
        // Fetches the configuration lazily when the data point lookup is null or empty. If that
        // fetch yields null, the method returns null, since no data point filter could be resolved
        // without it.
        if (availableDataPoints is not {Count: > 0})
        {
            var serverResponse = await GetAsync<Instrumental.Response?>(isInstitutional ? INSTRUMENTS_URL_INSTITUTIONAL : INSTRUMENTS_URL_RETAIL);
            if (serverResponse == null)
                return null;
            ProcessInstrumentsResponse(serverResponse);
        }

        // Every request uses the INSTRUMENT_TYPE category and starts with empty lists that the
        // loop below fills. AllAsOutputs is always true, and SnapshotSize is the caller's page
        // size, 100 by default.
        var instrumentalScreenerRequest = new InstrumentalScreener.Request
        {
            InstrumentCategory = INSTRUMENT_TYPE,
            DataPoints = [],
            Selectors = [],
            Filters = [],
            Sorters = [],
            Options = new InstrumentalScreener.ScreenOptions
            {
                SnapshotSize = pageSize,
                AllAsOutputs = true
            }
        };
        // Symbols collected from UNDERLYING expressions; a set, so a symbol named twice is sent
        // once.
        var titles = new HashSet<string>();
        // Instrument type names from INSTRUMENT_TYPE expressions, deduplicated the same way.
        var selectors = new HashSet<string>();
        // Maps a data point expression key to its index in DataPoints. Each entry is added
        // together with its list item, so Count is always the next free index. For example, the
        // first new key gets 0, a second new key gets 1, and repeating the first key reuses 0.
        var dataPointExpressionLookup = new Dictionary<string, int>();

        foreach (QScreenerExpression expressions in expressionList.Expressions)
        {
            // An expression with a right operand is handled only when that operand is IS_ON or
            // IS_OFF. Any other right operand falls through to the continue below and adds
            // nothing.
            if (expressions.RightOperand is not null)
            {
                if (expressions.RightOperand.Name.Equals("IS_ON") || expressions.RightOperand.Name.Equals("IS_OFF"))
                {
                    // The expression text built from the left operand and its parameters is the
                    // dedupe key, so two filters on the same data point with the same parameters
                    // share one DataPoints entry.
                    InstrumentalScreener.DataPointExpression dataPointExpression = CreateDataPointExpression(expressions.LeftOperand);

                    if (!dataPointExpressionLookup.TryGetValue(dataPointExpression.Expr, out int index))
                    {
                        // Assigns the next index and records it in one statement, before the list
                        // grows, which keeps the lookup and DataPoints in step.
                        dataPointExpressionLookup[dataPointExpression.Expr] = index = dataPointExpressionLookup.Count;

                        instrumentalScreenerRequest.DataPoints.Add(dataPointExpression);
                    }

                    // The filter refers to its data point by index. Its single alternative carries
                    // the predicate, negation and arguments produced by ParseExpression.
                    instrumentalScreenerRequest.Filters.Add(new InstrumentalScreener.Filter
                    {
                        Datapoint = index,
                        Alternatives = [
                            ParseExpression(expressions)
                        ]
                    });
                }
                // Leaves the switch out for every expression with a right operand, whether or not
                // it was handled.
                continue;
            }

            // Without a right operand, the left operand name decides the outcome: a symbol list,
            // an instrument type, or a known data point filtered by its Title value.
            switch (expressions.LeftOperand.Name)
            {
                case UNDERLYING:
                    // A missing Symbols entry, or one that is not an IEnumerable<string>, skips
                    // the expression. A string[] or List<string> qualifies, but a single string
                    // does not. Inside the switch, continue moves straight on to the next
                    // expression.
                    if (!expressions.LeftOperand.Parameters.TryGetValue("Symbols", out object? symbols))
                        continue;

                    if (symbols is not IEnumerable<string> symbolIterable)
                        continue;

                    foreach (string symbol in symbolIterable)
                    {
                        titles.Add(symbol);
                    }
                    break;
                case INSTRUMENT_TYPE:
                    // Only a string Title is accepted; a missing Title or any other value type
                    // skips the expression.
                    if (!expressions.LeftOperand.Parameters.TryGetValue("Title", out object? @typeName))
                    {
                        continue;
                    }

                    if (typeName is not string types)
                        continue;

                    selectors.Add(types);
                    break;
                default:
                    // Left operand names are looked up as server signatures, and unknown ones are
                    // skipped without any message.
                    string availableSignature = expressions.LeftOperand.Name;

                    if (!availableDataPoints.TryGetValue(availableSignature,
                            out Instrumental.DataPoint? availableDataPoint))
                        continue;

                    // Requires exactly one parameter, named Title. A null Parameters dictionary
                    // also fails, because null is not equal to 1, and the || stops before the
                    // lookup. Period and day-count columns therefore never pass here; the filter
                    // columns whose only parameter is a Title selector do.
                    if (expressions.LeftOperand.Parameters?.Count != 1 ||
                        !expressions.LeftOperand.Parameters.TryGetValue("Title", out object? title))
                        continue;

                    // Keyed by the server's expression name. For a parameterless data point,
                    // CreateDataPointExpression produces the same key, so both branches can share
                    // one DataPoints entry.
                    if (!dataPointExpressionLookup.TryGetValue(availableDataPoint.Name, out int dataPointIndex))
                    {
                        dataPointExpressionLookup[availableDataPoint.Name] = dataPointIndex = dataPointExpressionLookup.Count;

                        var dataPointExpression = new InstrumentalScreener.DataPointExpression
                        {
                            Expr = availableDataPoint.Name
                        };

                        // A display name is set only for locally defined columns. Otherwise it
                        // stays null and PostAsync leaves it out of the JSON.
                        if (availableColumns.TryGetValue(availableSignature, out QScreenerOperand? availableColumn))
                        {
                            dataPointExpression.Name = availableColumn.Title; // preserve custom column names in filters
                        }

                        instrumentalScreenerRequest.DataPoints.Add(dataPointExpression);
                    }

                    // Adds an equality filter: predicate is, not negated, with the Title value's
                    // text as its only argument. For example, a sector filter whose Title is "3"
                    // becomes is with the argument "3" on that data point.
                    instrumentalScreenerRequest.Filters.Add(new InstrumentalScreener.Filter
                    {
                        Datapoint = dataPointIndex,
                        Alternatives = [
                            new()
                            {
                                Predicate = "is",
                                IsNot = false,
                                Args = [title.ToString()!]
                            }
                        ]
                    });

                    break;
            }
        }

        // Symbols become a Title selector, which is sent only when at least one symbol was
        // collected.
        if (titles.Count > 0)
        {
            instrumentalScreenerRequest.Selectors.Add(new InstrumentalScreener.SelectorTitle
            {
                Values = titles.ToArray()
            });
        }

        // Instrument types become a Type selector, also only when the set is non-empty. When both
        // selectors exist, the Title selector comes first.
        if (selectors.Count > 0)
        {
            instrumentalScreenerRequest.Selectors.Add(new InstrumentalScreener.SelectorType
            {
                Values = selectors.ToArray()
            });
        }

        // Same host choice as for the configuration endpoint.
        string screenerUrl = isInstitutional ? SCREENER_URL_INSTITUTIONAL : SCREENER_URL_RETAIL;

        // POSTs the request. A failed call or an unreadable reply returns null rather than
        // throwing.
        return await PostAsync<ScreenerResponse?>(screenerUrl, instrumentalScreenerRequest);
    }

    /// <summary>
    /// Builds a data point expression for a filter operand, adding its parameters when the data point accepts them.
    /// </summary>
    private InstrumentalScreener.DataPointExpression CreateDataPointExpression(QScreenerFilterOperand operand)
    {
        var dataPointExpression = new InstrumentalScreener.DataPointExpression();
        // The display name starts empty and stays empty for operands that have no local column and
        // no parameters.
        string name = string.Empty;

        // A locally defined column supplies the display title.
        if (availableColumns.TryGetValue(operand.Name, out QScreenerOperand? availableColumn))
        {
            name = availableColumn.Title;
        }

        // Parameters are folded into the expression only when the server knows the data point and
        // the operand has at least one parameter. Operand parameters with no matching server
        // definition are skipped.
        if (availableDataPoints.TryGetValue(operand.Name, out Instrumental.DataPoint? availableDataPoint) && operand.Parameters.Count > 0)
        {
            var arguments = new List<string>();
            var values = new List<object>();

            foreach (var parameter in operand.Parameters)
            {
                // Server parameter definitions are matched by exact, case-sensitive name.
                Instrumental.DataPointParameter? definition =
                    availableDataPoint.Parameters.FirstOrDefault(p => p.Name.Equals(parameter.Key));

                if (definition == null)
                    continue;

                // The text form of the value is chosen from the server's declared parameter type.
                string argument = definition.Type == Instrumental.DataPointParameterType.Number
                    ? $"{parameter.Value}"
                    : "" + parameter.Value + "";

                // Raw values are kept separately to extend the display name, while each argument
                // pairs the parameter key with its text.
                values.Add(parameter.Value);
                arguments.Add(parameter.Key + "" + argument);
            }

            // The expression begins with the server's expression name, followed by the collected
            // arguments.
            dataPointExpression.Expr = availableDataPoint.Name + "" + string.Join("", arguments) + "";
            name = name + "" + string.Join("", values) + "";
        }
        else if (availableDataPoint != null)
        {
            // A known data point without parameters uses the server's expression name unchanged.
            dataPointExpression.Expr = availableDataPoint.Name;
        }
        else
        {
            // An unknown operand falls back to its own name as the expression.
            dataPointExpression.Expr = operand.Name;
        }

        // Still empty when no local column matched and no parameters were added.
        dataPointExpression.Name = name;
        return dataPointExpression;
    }

    #endregion

    #region Helpers

    /// <summary>
    /// Builds a left-side operand. The defaults make it a numeric function unless the caller passes
    /// a filter type and a value type, as the Title-selector columns do.
    /// </summary>
    private static QScreenerOperand CreateInstrumentsOperand(
        string group,
        string name,
        string title,
        QScreenerParameter[]? parameters = null,
        QScreenerOperandType operandType = QScreenerOperandType.Function,
        QScreenerOperandValueType valueType = QScreenerOperandValueType.Numeric,
        string? description = null)
    {
        QScreenerOperand operand = new()
        {
            Group = group,
            Name = name,
            Title = title,
            OperandType = operandType,
            ValueType = valueType,
            Parameters = parameters,
            Side = QScreenerOperandSide.Left,
            Description = description
        };
        return operand;
    }

    /// <summary>
    /// Each call returns a fresh parameter object, so operands never share parameter instances. The
    /// compare mode offers four variants and defaults to TIME, the last of them.
    /// </summary>
    private static QScreenerParameter CreateCompareParameter()
    {
        return new QScreenerSelectorParameter
        {
            Group = UNDERLYING,
            Name = "OffsetType",
            Text = "Compare",
            DefaultValue = "TIME",
            Variants =
            [
                new()
                {
                    DisplayValue = "Instant",
                    Value = "NO"
                },
                new()
                {
                    DisplayValue = "Tick",
                    Value = "TICK"
                },
                new()
                {
                    DisplayValue = "Candle",
                    Value = "CLOSE"
                },
                new()
                {
                    DisplayValue = "Time",
                    Value = "TIME"
                }
            ],
            Type = QScreenerParameterType.Enum
        };
    }

    /// <summary>
    /// The flag changes only the label: Period for candle-count columns and Time period for
    /// time-period columns. The values PERIOD_01 to PERIOD_15 and the default PERIOD_01 are the
    /// same either way.
    /// </summary>
    private static QScreenerParameter CreatePeriodParameter(bool isDefaultText = true)
    {
        return new QScreenerSelectorParameter
        {
            Group = UNDERLYING,
            Name = "PeriodType",
            Text = isDefaultText ? "Period" : "Time period",
            DefaultValue = "PERIOD_01",
            Variants =
            [
                new() { DisplayValue = "Period 1", Value = "PERIOD_01" },
                new() { DisplayValue = "Period 2", Value = "PERIOD_02" },
                new() { DisplayValue = "Period 3", Value = "PERIOD_03" },
                new() { DisplayValue = "Period 4", Value = "PERIOD_04" },
                new() { DisplayValue = "Period 5", Value = "PERIOD_05" },
                new() { DisplayValue = "Period 6", Value = "PERIOD_06" },
                new() { DisplayValue = "Period 7", Value = "PERIOD_07" },
                new() { DisplayValue = "Period 8", Value = "PERIOD_08" },
                new() { DisplayValue = "Period 9", Value = "PERIOD_09" },
                new() { DisplayValue = "Period 10", Value = "PERIOD_10" },
                new() { DisplayValue = "Period 11", Value = "PERIOD_11" },
                new() { DisplayValue = "Period 12", Value = "PERIOD_12" },
                new() { DisplayValue = "Period 13", Value = "PERIOD_13" },
                new() { DisplayValue = "Period 14", Value = "PERIOD_14" },
                new() { DisplayValue = "Period 15", Value = "PERIOD_15" }
            ],
            Type = QScreenerParameterType.Enum
        };
    }

    /// <summary>
    /// Whole-number day count from 1 to 9999, defaulting to 1. DecimalPlaces 0 and Step 1 keep it
    /// integral even though its type is Float.
    /// </summary>
    private static QScreenerParameter CreateDayCountParameter()
    {
        return new QScreenerNumberParameter
        {
            Group = UNDERLYING,
            Name = "DayCount",
            Text = "Days",
            Min = 1,
            Max = 9999,
            DecimalPlaces = 0,
            DefaultValue = 1,
            Step = 1,
            Type = QScreenerParameterType.Float
        };
    }

    /// <summary>
    /// Four short periods whose values are PERIOD_12 to PERIOD_15, the same values as the last four
    /// entries of the period selector, with PERIOD_12 as default. Labelled Short period unless the
    /// flag asks for Period.
    /// </summary>
    private static QScreenerParameter CreateShortPeriodParameter(bool isDefaultText = false)
    {
        return new QScreenerSelectorParameter
        {
            Group = UNDERLYING,
            Name = "ShortPeriodType",
            Text = isDefaultText ? "Period" : "Short period",
            DefaultValue = "PERIOD_12",
            Variants =
            [
                new() { DisplayValue = "Short period 1", Value = "PERIOD_12" },
                new() { DisplayValue = "Short period 2", Value = "PERIOD_13" },
                new() { DisplayValue = "Short period 3", Value = "PERIOD_14" },
                new() { DisplayValue = "Short period 4", Value = "PERIOD_15" }
            ],
            Type = QScreenerParameterType.Enum
        };
    }

    /// <summary>
    /// Registers the screener columns that are offered in addition to the server's data points.
    /// </summary>
    private void InitAdditionalFilters()
    {
        // Price
        availableColumns["PRICE_01"] = CreateInstrumentsOperand(PRICE, "PRICE_01", "Price 01");
        // Plain numeric price columns with no parameters.
        availableColumns["PRICE_02"] = CreateInstrumentsOperand(PRICE, "PRICE_02", "Price 02");
        availableColumns["PRICE_03"] = CreateInstrumentsOperand(PRICE, "PRICE_03", "Price 03");
        availableColumns["PRICE_04"] = CreateInstrumentsOperand(PRICE, "PRICE_04", "Price 04");
        availableColumns["PRICE_05"] = CreateInstrumentsOperand(PRICE, "PRICE_05", "Price 05");
        availableColumns["PRICE_06"] = CreateInstrumentsOperand(PRICE, "PRICE_06", "Price 06");
        availableColumns["PRICE_07"] = CreateInstrumentsOperand(PRICE, "PRICE_07", "Price 07");
        // From here the price columns come in pairs that share one title. The even key counts
        // candles (day count, period, compare) and the following odd key uses a time period (short
        // period, time period, compare); only the description constants tell the two apart in a
        // picker.
        availableColumns["PRICE_08"] = CreateInstrumentsOperand(PRICE, "PRICE_08", "Price 08",
            [CreateDayCountParameter(), CreatePeriodParameter(true), CreateCompareParameter()], description: BY_CANDLE_COUNT);
        availableColumns["PRICE_09"] = CreateInstrumentsOperand(PRICE, "PRICE_09", "Price 08",
            [CreateShortPeriodParameter(false), CreatePeriodParameter(false), CreateCompareParameter()], description: BY_TIME_PERIOD);
        availableColumns["PRICE_10"] = CreateInstrumentsOperand(PRICE, "PRICE_10", "Price 10",
            [CreateDayCountParameter(), CreatePeriodParameter(true), CreateCompareParameter()], description: BY_CANDLE_COUNT);
        availableColumns["PRICE_11"] = CreateInstrumentsOperand(PRICE, "PRICE_11", "Price 10",
            [CreateShortPeriodParameter(false), CreatePeriodParameter(false), CreateCompareParameter()], description: BY_TIME_PERIOD);
        availableColumns["PRICE_12"] = CreateInstrumentsOperand(PRICE, "PRICE_12", "Price 12",
            [CreateDayCountParameter(), CreatePeriodParameter(true), CreateCompareParameter()], description: BY_CANDLE_COUNT);
        availableColumns["PRICE_13"] = CreateInstrumentsOperand(PRICE, "PRICE_13", "Price 12",
            [CreateShortPeriodParameter(false), CreatePeriodParameter(false), CreateCompareParameter()], description: BY_TIME_PERIOD);
        availableColumns["PRICE_14"] = CreateInstrumentsOperand(PRICE, "PRICE_14", "Price 14",
            [CreateDayCountParameter(), CreatePeriodParameter(true), CreateCompareParameter()], description: BY_CANDLE_COUNT);
        availableColumns["PRICE_15"] = CreateInstrumentsOperand(PRICE, "PRICE_15", "Price 14",
            [CreateShortPeriodParameter(false), CreatePeriodParameter(false), CreateCompareParameter()], description: BY_TIME_PERIOD);
        availableColumns["PRICE_16"] = CreateInstrumentsOperand(PRICE, "PRICE_16", "Price 16",
            [CreateDayCountParameter(), CreatePeriodParameter(true), CreateCompareParameter()], description: BY_CANDLE_COUNT);
        availableColumns["PRICE_17"] = CreateInstrumentsOperand(PRICE, "PRICE_17", "Price 16",
            [CreateShortPeriodParameter(false), CreatePeriodParameter(false), CreateCompareParameter()], description: BY_TIME_PERIOD);
        availableColumns["PRICE_18"] = CreateInstrumentsOperand(PRICE, "PRICE_18", "Price 18",
            [CreateDayCountParameter(), CreatePeriodParameter(true), CreateCompareParameter()], description: BY_CANDLE_COUNT);
        availableColumns["PRICE_19"] = CreateInstrumentsOperand(PRICE, "PRICE_19", "Price 18",
            [CreateShortPeriodParameter(false), CreatePeriodParameter(false), CreateCompareParameter()], description: BY_TIME_PERIOD);
        availableColumns["PRICE_20"] = CreateInstrumentsOperand(PRICE, "PRICE_20", "Price 20",
            [CreateDayCountParameter(), CreatePeriodParameter(true), CreateCompareParameter()], description: BY_CANDLE_COUNT);
        availableColumns["PRICE_21"] = CreateInstrumentsOperand(PRICE, "PRICE_21", "Price 20",
            [CreateShortPeriodParameter(false), CreatePeriodParameter(false), CreateCompareParameter()], description: BY_TIME_PERIOD);
        availableColumns["PRICE_22"] = CreateInstrumentsOperand(PRICE, "PRICE_22", "Price 22",
            [CreateDayCountParameter(), CreatePeriodParameter(true), CreateCompareParameter()], description: BY_CANDLE_COUNT);
        availableColumns["PRICE_23"] = CreateInstrumentsOperand(PRICE, "PRICE_23", "Price 22",
            [CreateShortPeriodParameter(false), CreatePeriodParameter(false), CreateCompareParameter()], description: BY_TIME_PERIOD);
        availableColumns["PRICE_24"] = CreateInstrumentsOperand(PRICE, "PRICE_24", "Price 24",
            [CreateDayCountParameter(), CreatePeriodParameter(true), CreateCompareParameter()], description: BY_CANDLE_COUNT);
        availableColumns["PRICE_25"] = CreateInstrumentsOperand(PRICE, "PRICE_25", "Price 24",
            [CreateShortPeriodParameter(false), CreatePeriodParameter(false), CreateCompareParameter()], description: BY_TIME_PERIOD);
        availableColumns["PRICE_26"] = CreateInstrumentsOperand(PRICE, "PRICE_26", "Price 26",
            [CreateDayCountParameter(), CreatePeriodParameter(true), CreateCompareParameter()], description: BY_CANDLE_COUNT);
        availableColumns["PRICE_27"] = CreateInstrumentsOperand(PRICE, "PRICE_27", "Price 26",
            [CreateShortPeriodParameter(false), CreatePeriodParameter(false), CreateCompareParameter()], description: BY_TIME_PERIOD);
        availableColumns["PRICE_28"] = CreateInstrumentsOperand(PRICE, "PRICE_28", "Price 28",
            [CreateDayCountParameter(), CreatePeriodParameter(true), CreateCompareParameter()], description: BY_CANDLE_COUNT);
        availableColumns["PRICE_29"] = CreateInstrumentsOperand(PRICE, "PRICE_29", "Price 28",
            [CreateShortPeriodParameter(false), CreatePeriodParameter(false), CreateCompareParameter()], description: BY_TIME_PERIOD);
        availableColumns["PRICE_30"] = CreateInstrumentsOperand(PRICE, "PRICE_30", "Price 30",
            [CreateDayCountParameter(), CreatePeriodParameter(true), CreateCompareParameter()], description: BY_CANDLE_COUNT);
        availableColumns["PRICE_31"] = CreateInstrumentsOperand(PRICE, "PRICE_31", "Price 30",
            [CreateShortPeriodParameter(false), CreatePeriodParameter(false), CreateCompareParameter()], description: BY_TIME_PERIOD);
        availableColumns["PRICE_32"] = CreateInstrumentsOperand(PRICE, "PRICE_32", "Price 32",
            [CreateDayCountParameter(), CreatePeriodParameter(true), CreateCompareParameter()], description: BY_CANDLE_COUNT);
        availableColumns["PRICE_33"] = CreateInstrumentsOperand(PRICE, "PRICE_33", "Price 32",
            [CreateShortPeriodParameter(false), CreatePeriodParameter(false), CreateCompareParameter()], description: BY_TIME_PERIOD);
        availableColumns["PRICE_34"] = CreateInstrumentsOperand(PRICE, "PRICE_34", "Price 34",
            [CreateDayCountParameter(), CreatePeriodParameter(true), CreateCompareParameter()], description: BY_CANDLE_COUNT);
        availableColumns["PRICE_35"] = CreateInstrumentsOperand(PRICE, "PRICE_35", "Price 34",
            [CreateShortPeriodParameter(false), CreatePeriodParameter(false), CreateCompareParameter()], description: BY_TIME_PERIOD);
        // Columns that take only a compare mode, or a period plus a compare mode, and carry no
        // description.
        availableColumns["PRICE_36"] = CreateInstrumentsOperand(PRICE, "PRICE_36", "Price 36",
            [CreateCompareParameter()]);
        availableColumns["PRICE_37"] = CreateInstrumentsOperand(PRICE, "PRICE_37", "Price 37",
            [CreateCompareParameter()]);
        availableColumns["PRICE_38"] = CreateInstrumentsOperand(PRICE, "PRICE_38", "Price 38",
            [CreateCompareParameter()]);
        availableColumns["PRICE_39"] = CreateInstrumentsOperand(PRICE, "PRICE_39", "Price 39",
            [CreatePeriodParameter(true), CreateCompareParameter()]);
        availableColumns["PRICE_40"] = CreateInstrumentsOperand(PRICE, "PRICE_40", "Price 40",
            [CreatePeriodParameter(true), CreateCompareParameter()]);
        availableColumns["PRICE_41"] = CreateInstrumentsOperand(PRICE, "PRICE_41", "Price 41",
            [CreatePeriodParameter(true), CreateCompareParameter()]);
        availableColumns["PRICE_42"] = CreateInstrumentsOperand(PRICE, "PRICE_42", "Price 42",
            [CreatePeriodParameter(true), CreateCompareParameter()]);
        availableColumns["PRICE_43"] = CreateInstrumentsOperand(PRICE, "PRICE_43", "Price 43",
            [CreatePeriodParameter(true), CreateCompareParameter()]);
        availableColumns["PRICE_44"] = CreateInstrumentsOperand(PRICE, "PRICE_44", "Price 44",
            [CreatePeriodParameter(true), CreateCompareParameter()]);
        availableColumns["PRICE_45"] = CreateInstrumentsOperand(PRICE, "PRICE_45", "Price 45",
            [CreatePeriodParameter(true), CreateCompareParameter()]);
        availableColumns["PRICE_46"] = CreateInstrumentsOperand(PRICE, "PRICE_46", "Price 46",
            [CreatePeriodParameter(true), CreateCompareParameter()]);
        availableColumns["PRICE_47"] = CreateInstrumentsOperand(PRICE, "PRICE_47", "Price 47",
            [CreateCompareParameter()]);
        availableColumns["PRICE_48"] = CreateInstrumentsOperand(PRICE, "PRICE_48", "Price 48",
            [CreateCompareParameter()]);
        availableColumns["PRICE_49"] = CreateInstrumentsOperand(PRICE, "PRICE_49", "Price 49",
            [CreateCompareParameter()]);
        availableColumns["PRICE_50"] = CreateInstrumentsOperand(PRICE, "PRICE_50", "Price 50",
            [CreateCompareParameter()]);
        availableColumns["PRICE_51"] = CreateInstrumentsOperand(PRICE, "PRICE_51", "Price 51",
            [CreatePeriodParameter(true), CreateCompareParameter()]);
        availableColumns["PRICE_52"] = CreateInstrumentsOperand(PRICE, "PRICE_52", "Price 52",
            [CreatePeriodParameter(true), CreateCompareParameter()]);

        // Volume
        availableColumns["VOLUME_01"] = CreateInstrumentsOperand(VOLUME, "VOLUME_01", "Volume 01");
        // Volume columns follow the same split: four plain ones, then two candle-count and
        // time-period pairs.
        availableColumns["VOLUME_02"] = CreateInstrumentsOperand(VOLUME, "VOLUME_02", "Volume 02");
        availableColumns["VOLUME_03"] = CreateInstrumentsOperand(VOLUME, "VOLUME_03", "Volume 03");
        availableColumns["VOLUME_04"] = CreateInstrumentsOperand(VOLUME, "VOLUME_04", "Volume 04");
        availableColumns["VOLUME_05"] = CreateInstrumentsOperand(VOLUME, "VOLUME_05", "Volume 05",
            [CreateDayCountParameter(), CreatePeriodParameter(true), CreateCompareParameter()], description: BY_CANDLE_COUNT);
        availableColumns["VOLUME_06"] = CreateInstrumentsOperand(VOLUME, "VOLUME_06", "Volume 05",
            [CreateShortPeriodParameter(false), CreatePeriodParameter(false), CreateCompareParameter()], description: BY_TIME_PERIOD);
        availableColumns["VOLUME_07"] = CreateInstrumentsOperand(VOLUME, "VOLUME_07", "Volume 07",
            [CreateDayCountParameter(), CreatePeriodParameter(true), CreateCompareParameter()], description: BY_CANDLE_COUNT);
        availableColumns["VOLUME_08"] = CreateInstrumentsOperand(VOLUME, "VOLUME_08", "Volume 07",
            [CreateShortPeriodParameter(false), CreatePeriodParameter(false), CreateCompareParameter()], description: BY_TIME_PERIOD);

        // Volatility
        availableColumns["VOLATILITY_01"] = CreateInstrumentsOperand(VOLATILITY, "VOLATILITY_01", "Volatility 01",
            [CreateDayCountParameter(), CreatePeriodParameter(true), CreateCompareParameter()], description: BY_CANDLE_COUNT);
        // Second half of the first volatility pair. The remaining volatility columns take no
        // parameters.
        availableColumns["VOLATILITY_02"] = CreateInstrumentsOperand(VOLATILITY, "VOLATILITY_02", "Volatility 01",
            [CreateShortPeriodParameter(false), CreatePeriodParameter(false), CreateCompareParameter()], description: BY_TIME_PERIOD);
        availableColumns["VOLATILITY_03"] = CreateInstrumentsOperand(VOLATILITY, "VOLATILITY_03", "Volatility 03");
        availableColumns["VOLATILITY_04"] = CreateInstrumentsOperand(VOLATILITY, "VOLATILITY_04", "Volatility 04");
        availableColumns["VOLATILITY_05"] = CreateInstrumentsOperand(VOLATILITY, "VOLATILITY_05", "Volatility 05");
        availableColumns["VOLATILITY_06"] = CreateInstrumentsOperand(VOLATILITY, "VOLATILITY_06", "Volatility 06");
        availableColumns["VOLATILITY_07"] = CreateInstrumentsOperand(VOLATILITY, "VOLATILITY_07", "Volatility 07");
        availableColumns["VOLATILITY_08"] = CreateInstrumentsOperand(VOLATILITY, "VOLATILITY_08", "Volatility 08");
        availableColumns["VOLATILITY_09"] = CreateInstrumentsOperand(VOLATILITY, "VOLATILITY_09", "Volatility 09");
        availableColumns["VOLATILITY_10"] = CreateInstrumentsOperand(VOLATILITY, "VOLATILITY_10", "Volatility 10");
        availableColumns["VOLATILITY_11"] = CreateInstrumentsOperand(VOLATILITY, "VOLATILITY_11", "Volatility 11");
        availableColumns["VOLATILITY_12"] = CreateInstrumentsOperand(VOLATILITY, "VOLATILITY_12", "Volatility 12");
        availableColumns["VOLATILITY_13"] = CreateInstrumentsOperand(VOLATILITY, "VOLATILITY_13", "Volatility 13");
        availableColumns["VOLATILITY_14"] = CreateInstrumentsOperand(VOLATILITY, "VOLATILITY_14", "Volatility 14");
        availableColumns["VOLATILITY_15"] = CreateInstrumentsOperand(VOLATILITY, "VOLATILITY_15", "Volatility 15");
        availableColumns["VOLATILITY_16"] = CreateInstrumentsOperand(VOLATILITY, "VOLATILITY_16", "Volatility 16");
        availableColumns["VOLATILITY_17"] = CreateInstrumentsOperand(VOLATILITY, "VOLATILITY_17", "Volatility 17");
        availableColumns["VOLATILITY_18"] = CreateInstrumentsOperand(VOLATILITY, "VOLATILITY_18", "Volatility 18");
        availableColumns["VOLATILITY_19"] = CreateInstrumentsOperand(VOLATILITY, "VOLATILITY_19", "Volatility 19");
        availableColumns["VOLATILITY_20"] = CreateInstrumentsOperand(VOLATILITY, "VOLATILITY_20", "Volatility 20");

        // Fundamental
        availableColumns["FUNDAMENTAL_01"] = CreateInstrumentsOperand(FUNDAMENTAL, "FUNDAMENTAL_01", "Fundamental 01");
        // Fundamental columns 01 to 36 are plain numeric columns without parameters.
        availableColumns["FUNDAMENTAL_02"] = CreateInstrumentsOperand(FUNDAMENTAL, "FUNDAMENTAL_02", "Fundamental 02");
        availableColumns["FUNDAMENTAL_03"] = CreateInstrumentsOperand(FUNDAMENTAL, "FUNDAMENTAL_03", "Fundamental 03");
        availableColumns["FUNDAMENTAL_04"] = CreateInstrumentsOperand(FUNDAMENTAL, "FUNDAMENTAL_04", "Fundamental 04");
        availableColumns["FUNDAMENTAL_05"] = CreateInstrumentsOperand(FUNDAMENTAL, "FUNDAMENTAL_05", "Fundamental 05");
        availableColumns["FUNDAMENTAL_06"] = CreateInstrumentsOperand(FUNDAMENTAL, "FUNDAMENTAL_06", "Fundamental 06");
        availableColumns["FUNDAMENTAL_07"] = CreateInstrumentsOperand(FUNDAMENTAL, "FUNDAMENTAL_07", "Fundamental 07");
        availableColumns["FUNDAMENTAL_08"] = CreateInstrumentsOperand(FUNDAMENTAL, "FUNDAMENTAL_08", "Fundamental 08");
        availableColumns["FUNDAMENTAL_09"] = CreateInstrumentsOperand(FUNDAMENTAL, "FUNDAMENTAL_09", "Fundamental 09");
        availableColumns["FUNDAMENTAL_10"] = CreateInstrumentsOperand(FUNDAMENTAL, "FUNDAMENTAL_10", "Fundamental 10");
        availableColumns["FUNDAMENTAL_11"] = CreateInstrumentsOperand(FUNDAMENTAL, "FUNDAMENTAL_11", "Fundamental 11");
        availableColumns["FUNDAMENTAL_12"] = CreateInstrumentsOperand(FUNDAMENTAL, "FUNDAMENTAL_12", "Fundamental 12");
        availableColumns["FUNDAMENTAL_13"] = CreateInstrumentsOperand(FUNDAMENTAL, "FUNDAMENTAL_13", "Fundamental 13");
        availableColumns["FUNDAMENTAL_14"] = CreateInstrumentsOperand(FUNDAMENTAL, "FUNDAMENTAL_14", "Fundamental 14");
        availableColumns["FUNDAMENTAL_15"] = CreateInstrumentsOperand(FUNDAMENTAL, "FUNDAMENTAL_15", "Fundamental 15");
        availableColumns["FUNDAMENTAL_16"] = CreateInstrumentsOperand(FUNDAMENTAL, "FUNDAMENTAL_16", "Fundamental 16");
        availableColumns["FUNDAMENTAL_17"] = CreateInstrumentsOperand(FUNDAMENTAL, "FUNDAMENTAL_17", "Fundamental 17");
        availableColumns["FUNDAMENTAL_18"] = CreateInstrumentsOperand(FUNDAMENTAL, "FUNDAMENTAL_18", "Fundamental 18");
        availableColumns["FUNDAMENTAL_19"] = CreateInstrumentsOperand(FUNDAMENTAL, "FUNDAMENTAL_19", "Fundamental 19");
        availableColumns["FUNDAMENTAL_20"] = CreateInstrumentsOperand(FUNDAMENTAL, "FUNDAMENTAL_20", "Fundamental 20");
        availableColumns["FUNDAMENTAL_21"] = CreateInstrumentsOperand(FUNDAMENTAL, "FUNDAMENTAL_21", "Fundamental 21");
        availableColumns["FUNDAMENTAL_22"] = CreateInstrumentsOperand(FUNDAMENTAL, "FUNDAMENTAL_22", "Fundamental 22");
        availableColumns["FUNDAMENTAL_23"] = CreateInstrumentsOperand(FUNDAMENTAL, "FUNDAMENTAL_23", "Fundamental 23");
        availableColumns["FUNDAMENTAL_24"] = CreateInstrumentsOperand(FUNDAMENTAL, "FUNDAMENTAL_24", "Fundamental 24");
        availableColumns["FUNDAMENTAL_25"] = CreateInstrumentsOperand(FUNDAMENTAL, "FUNDAMENTAL_25", "Fundamental 25");
        availableColumns["FUNDAMENTAL_26"] = CreateInstrumentsOperand(FUNDAMENTAL, "FUNDAMENTAL_26", "Fundamental 26");
        availableColumns["FUNDAMENTAL_27"] = CreateInstrumentsOperand(FUNDAMENTAL, "FUNDAMENTAL_27", "Fundamental 27");
        availableColumns["FUNDAMENTAL_28"] = CreateInstrumentsOperand(FUNDAMENTAL, "FUNDAMENTAL_28", "Fundamental 28");
        availableColumns["FUNDAMENTAL_29"] = CreateInstrumentsOperand(FUNDAMENTAL, "FUNDAMENTAL_29", "Fundamental 29");
        availableColumns["FUNDAMENTAL_30"] = CreateInstrumentsOperand(FUNDAMENTAL, "FUNDAMENTAL_30", "Fundamental 30");
        availableColumns["FUNDAMENTAL_31"] = CreateInstrumentsOperand(FUNDAMENTAL, "FUNDAMENTAL_31", "Fundamental 31");
        availableColumns["FUNDAMENTAL_32"] = CreateInstrumentsOperand(FUNDAMENTAL, "FUNDAMENTAL_32", "Fundamental 32");
        availableColumns["FUNDAMENTAL_33"] = CreateInstrumentsOperand(FUNDAMENTAL, "FUNDAMENTAL_33", "Fundamental 33");
        availableColumns["FUNDAMENTAL_34"] = CreateInstrumentsOperand(FUNDAMENTAL, "FUNDAMENTAL_34", "Fundamental 34");
        availableColumns["FUNDAMENTAL_35"] = CreateInstrumentsOperand(FUNDAMENTAL, "FUNDAMENTAL_35", "Fundamental 35");
        availableColumns["FUNDAMENTAL_36"] = CreateInstrumentsOperand(FUNDAMENTAL, "FUNDAMENTAL_36", "Fundamental 36");
        // A Boolean filter column with a single Title selector is the shape the screening method's
        // default branch accepts: the chosen variant value is sent as the argument of an is
        // filter.
        availableColumns["FUNDAMENTAL_37"] = CreateInstrumentsOperand(FUNDAMENTAL, "FUNDAMENTAL_37", "Fundamental 37",
            [
                new QScreenerSelectorParameter
                {
                    // Default is the first of the three variants.
                    DefaultValue = "CLOSE",
                    Group = UNDERLYING,
                    Name = "Title",
                    Text = "Fundamental 37",
                    Type = QScreenerParameterType.Enum,
                    Variants =
                    [
                        new()
                        {
                            DisplayValue = "Candle",
                            Value = "CLOSE"
                        },
                        new()
                        {
                            DisplayValue = "Tick",
                            Value = "TICK"
                        },
                        new()
                        {
                            DisplayValue = "Option 3",
                            Value = "OPTION_3"
                        }
                    ]
                }
            ], QScreenerOperandType.Filter, QScreenerOperandValueType.Boolean);
        // Industry filter offering every key of morningstarIndustryCodes as a variant, with the
        // key as value and the readable name as display text.
        availableColumns["INDUSTRY_GROUP_CODE"] = CreateInstrumentsOperand(FUNDAMENTAL, "INDUSTRY_GROUP_CODE", MORNINGSTAR_INDUSTRY_CODE,
            [
                new QScreenerSelectorParameter
                {
                    Name = "Title",
                    DefaultValue = morningstarIndustryCodeTitleSelectorDefaultValue,
                    Group = UNDERLYING,
                    Text = MORNINGSTAR_INDUSTRY_CODE,
                    Type = QScreenerParameterType.Enum,
                    Variants = morningstarIndustryCodes
                        .Select(code => new QScreenerSelectorItem
                        {
                            Value = code.Key,
                            DisplayValue = code.Value
                        }).ToArray()
                }
            ], QScreenerOperandType.Filter, QScreenerOperandValueType.Boolean);
        // Sector filter built the same way from the sector table; its values are the
        // numeric-string keys 0 to 10.
        availableColumns["SECTOR_CODE"] = CreateInstrumentsOperand(FUNDAMENTAL, "SECTOR_CODE", MORNINGSTAR_SECTOR_CODE,
            [
                new QScreenerSelectorParameter
                {
                    Name = "Title",
                    DefaultValue = morningstarSectorCodeTitleSelectorDefaultValue,
                    Group = UNDERLYING,
                    Text = MORNINGSTAR_SECTOR_CODE,
                    Type = QScreenerParameterType.Enum,
                    Variants = morningstarSectorCodes
                        .Select(code => new QScreenerSelectorItem
                        {
                            Value = code.Key,
                            DisplayValue = code.Value
                        }).ToArray()
                }
            ], QScreenerOperandType.Filter, QScreenerOperandValueType.Boolean);

        // Technical Indicator
        availableColumns["TECHNICAL_01"] = CreateInstrumentsOperand(TECHNICAL_INDICATOR, "TECHNICAL_01", "Technical 01",
            [CreateDayCountParameter(), CreatePeriodParameter(true), CreateCompareParameter()]);
        // Technical columns 02 to 13 take only a compare mode, or a period and a compare mode;
        // TECHNICAL_01 also takes a day count.
        availableColumns["TECHNICAL_02"] = CreateInstrumentsOperand(TECHNICAL_INDICATOR, "TECHNICAL_02", "Technical 02",
            [CreateCompareParameter()]);
        availableColumns["TECHNICAL_03"] = CreateInstrumentsOperand(TECHNICAL_INDICATOR, "TECHNICAL_03", "Technical 03",
            [CreateCompareParameter()]);
        availableColumns["TECHNICAL_04"] = CreateInstrumentsOperand(TECHNICAL_INDICATOR, "TECHNICAL_04", "Technical 04",
            [CreatePeriodParameter(true), CreateCompareParameter()]);
        availableColumns["TECHNICAL_05"] = CreateInstrumentsOperand(TECHNICAL_INDICATOR, "TECHNICAL_05", "Technical 05",
            [CreateCompareParameter()]);
        availableColumns["TECHNICAL_06"] = CreateInstrumentsOperand(TECHNICAL_INDICATOR, "TECHNICAL_06", "Technical 06",
            [CreateCompareParameter()]);
        availableColumns["TECHNICAL_07"] = CreateInstrumentsOperand(TECHNICAL_INDICATOR, "TECHNICAL_07", "Technical 07",
            [CreatePeriodParameter(true), CreateCompareParameter()]);
        availableColumns["TECHNICAL_08"] = CreateInstrumentsOperand(TECHNICAL_INDICATOR, "TECHNICAL_08", "Technical 08",
            [CreatePeriodParameter(true), CreateCompareParameter()]);
        availableColumns["TECHNICAL_09"] = CreateInstrumentsOperand(TECHNICAL_INDICATOR, "TECHNICAL_09", "Technical 09",
            [CreatePeriodParameter(true), CreateCompareParameter()]);
        availableColumns["TECHNICAL_10"] = CreateInstrumentsOperand(TECHNICAL_INDICATOR, "TECHNICAL_10", "Technical 10",
            [CreatePeriodParameter(true), CreateCompareParameter()]);
        availableColumns["TECHNICAL_11"] = CreateInstrumentsOperand(TECHNICAL_INDICATOR, "TECHNICAL_11", "Technical 11",
            [CreatePeriodParameter(true), CreateCompareParameter()]);
        availableColumns["TECHNICAL_12"] = CreateInstrumentsOperand(TECHNICAL_INDICATOR, "TECHNICAL_12", "Technical 12",
            [CreatePeriodParameter(true), CreateCompareParameter()]);
        availableColumns["TECHNICAL_13"] = CreateInstrumentsOperand(TECHNICAL_INDICATOR, "TECHNICAL_13", "Technical 13",
            [CreatePeriodParameter(true), CreateCompareParameter()]);
        // Technical columns 14 to 39 repeat the paired candle-count and time-period layout.
        availableColumns["TECHNICAL_14"] = CreateInstrumentsOperand(TECHNICAL_INDICATOR, "TECHNICAL_14", "Technical 14",
            [CreateDayCountParameter(), CreatePeriodParameter(true), CreateCompareParameter()], description: BY_CANDLE_COUNT);
        availableColumns["TECHNICAL_15"] = CreateInstrumentsOperand(TECHNICAL_INDICATOR, "TECHNICAL_15", "Technical 14",
            [CreateShortPeriodParameter(false), CreatePeriodParameter(false), CreateCompareParameter()], description: BY_TIME_PERIOD);
        availableColumns["TECHNICAL_16"] = CreateInstrumentsOperand(TECHNICAL_INDICATOR, "TECHNICAL_16", "Technical 16",
            [CreateDayCountParameter(), CreatePeriodParameter(true), CreateCompareParameter()], description: BY_CANDLE_COUNT);
        availableColumns["TECHNICAL_17"] = CreateInstrumentsOperand(TECHNICAL_INDICATOR, "TECHNICAL_17", "Technical 16",
            [CreateShortPeriodParameter(false), CreatePeriodParameter(false), CreateCompareParameter()], description: BY_TIME_PERIOD);
        availableColumns["TECHNICAL_18"] = CreateInstrumentsOperand(TECHNICAL_INDICATOR, "TECHNICAL_18", "Technical 18",
            [CreateDayCountParameter(), CreatePeriodParameter(true), CreateCompareParameter()], description: BY_CANDLE_COUNT);
        availableColumns["TECHNICAL_19"] = CreateInstrumentsOperand(TECHNICAL_INDICATOR, "TECHNICAL_19", "Technical 18",
            [CreateShortPeriodParameter(false), CreatePeriodParameter(false), CreateCompareParameter()], description: BY_TIME_PERIOD);
        availableColumns["TECHNICAL_20"] = CreateInstrumentsOperand(TECHNICAL_INDICATOR, "TECHNICAL_20", "Technical 20",
            [CreateDayCountParameter(), CreatePeriodParameter(true), CreateCompareParameter()], description: BY_CANDLE_COUNT);
        availableColumns["TECHNICAL_21"] = CreateInstrumentsOperand(TECHNICAL_INDICATOR, "TECHNICAL_21", "Technical 20",
            [CreateShortPeriodParameter(false), CreatePeriodParameter(false), CreateCompareParameter()], description: BY_TIME_PERIOD);
        availableColumns["TECHNICAL_22"] = CreateInstrumentsOperand(TECHNICAL_INDICATOR, "TECHNICAL_22", "Technical 22",
            [CreateDayCountParameter(), CreatePeriodParameter(true), CreateCompareParameter()], description: BY_CANDLE_COUNT);
        availableColumns["TECHNICAL_23"] = CreateInstrumentsOperand(TECHNICAL_INDICATOR, "TECHNICAL_23", "Technical 22",
            [CreateShortPeriodParameter(false), CreatePeriodParameter(false), CreateCompareParameter()], description: BY_TIME_PERIOD);
        availableColumns["TECHNICAL_24"] = CreateInstrumentsOperand(TECHNICAL_INDICATOR, "TECHNICAL_24", "Technical 24",
            [CreateDayCountParameter(), CreatePeriodParameter(true), CreateCompareParameter()], description: BY_CANDLE_COUNT);
        availableColumns["TECHNICAL_25"] = CreateInstrumentsOperand(TECHNICAL_INDICATOR, "TECHNICAL_25", "Technical 24",
            [CreateShortPeriodParameter(false), CreatePeriodParameter(false), CreateCompareParameter()], description: BY_TIME_PERIOD);
        availableColumns["TECHNICAL_26"] = CreateInstrumentsOperand(TECHNICAL_INDICATOR, "TECHNICAL_26", "Technical 26",
            [CreateDayCountParameter(), CreatePeriodParameter(true), CreateCompareParameter()], description: BY_CANDLE_COUNT);
        availableColumns["TECHNICAL_27"] = CreateInstrumentsOperand(TECHNICAL_INDICATOR, "TECHNICAL_27", "Technical 26",
            [CreateShortPeriodParameter(false), CreatePeriodParameter(false), CreateCompareParameter()], description: BY_TIME_PERIOD);
        availableColumns["TECHNICAL_28"] = CreateInstrumentsOperand(TECHNICAL_INDICATOR, "TECHNICAL_28", "Technical 28",
            [CreateDayCountParameter(), CreatePeriodParameter(true), CreateCompareParameter()], description: BY_CANDLE_COUNT);
        availableColumns["TECHNICAL_29"] = CreateInstrumentsOperand(TECHNICAL_INDICATOR, "TECHNICAL_29", "Technical 28",
            [CreateShortPeriodParameter(false), CreatePeriodParameter(false), CreateCompareParameter()], description: BY_TIME_PERIOD);
        availableColumns["TECHNICAL_30"] = CreateInstrumentsOperand(TECHNICAL_INDICATOR, "TECHNICAL_30", "Technical 30",
            [CreateDayCountParameter(), CreatePeriodParameter(true), CreateCompareParameter()], description: BY_CANDLE_COUNT);
        availableColumns["TECHNICAL_31"] = CreateInstrumentsOperand(TECHNICAL_INDICATOR, "TECHNICAL_31", "Technical 30",
            [CreateShortPeriodParameter(false), CreatePeriodParameter(false), CreateCompareParameter()], description: BY_TIME_PERIOD);
        availableColumns["TECHNICAL_32"] = CreateInstrumentsOperand(TECHNICAL_INDICATOR, "TECHNICAL_32", "Technical 32",
            [CreateDayCountParameter(), CreatePeriodParameter(true), CreateCompareParameter()], description: BY_CANDLE_COUNT);
        availableColumns["TECHNICAL_33"] = CreateInstrumentsOperand(TECHNICAL_INDICATOR, "TECHNICAL_33", "Technical 32",
            [CreateShortPeriodParameter(false), CreatePeriodParameter(false), CreateCompareParameter()], description: BY_TIME_PERIOD);
        availableColumns["TECHNICAL_34"] = CreateInstrumentsOperand(TECHNICAL_INDICATOR, "TECHNICAL_34", "Technical 34",
            [CreateDayCountParameter(), CreatePeriodParameter(true), CreateCompareParameter()], description: BY_CANDLE_COUNT);
        availableColumns["TECHNICAL_35"] = CreateInstrumentsOperand(TECHNICAL_INDICATOR, "TECHNICAL_35", "Technical 34",
            [CreateShortPeriodParameter(false), CreatePeriodParameter(false), CreateCompareParameter()], description: BY_TIME_PERIOD);
        availableColumns["TECHNICAL_36"] = CreateInstrumentsOperand(TECHNICAL_INDICATOR, "TECHNICAL_36", "Technical 36",
            [CreateDayCountParameter(), CreatePeriodParameter(true), CreateCompareParameter()], description: BY_CANDLE_COUNT);
        availableColumns["TECHNICAL_37"] = CreateInstrumentsOperand(TECHNICAL_INDICATOR, "TECHNICAL_37", "Technical 36",
            [CreateShortPeriodParameter(false), CreatePeriodParameter(false), CreateCompareParameter()], description: BY_TIME_PERIOD);
        availableColumns["TECHNICAL_38"] = CreateInstrumentsOperand(TECHNICAL_INDICATOR, "TECHNICAL_38", "Technical 38",
            [CreateDayCountParameter(), CreatePeriodParameter(true), CreateCompareParameter()], description: BY_CANDLE_COUNT);
        availableColumns["TECHNICAL_39"] = CreateInstrumentsOperand(TECHNICAL_INDICATOR, "TECHNICAL_39", "Technical 38",
            [CreateShortPeriodParameter(false), CreatePeriodParameter(false), CreateCompareParameter()], description: BY_TIME_PERIOD);

        // Descriptive
        availableColumns["DESCRIPTIVE_01"] = CreateInstrumentsOperand(DESCRIPTIVE, "DESCRIPTIVE_01", "Descriptive 01",
            [
                new QScreenerSelectorParameter
                {
                    // Its variants are the strings of
                    // underlyingVolatilityScreenColumnsTimePeriodParameterDefaultValues, each used
                    // as both value and display text, with D30 as default.
                    Group = UNDERLYING,
                    Name = "Title",
                    Text = "Descriptive 01",
                    Type = QScreenerParameterType.Enum,
                    DefaultValue = underlyingVolatilityScreenColumnsTimePeriodParameterDefaultValue,
                    Variants = underlyingVolatilityScreenColumnsTimePeriodParameterDefaultValues
                        .Select(value => new QScreenerSelectorItem
                        {
                            DisplayValue = value,
                            Value = value
                        }).ToArray()
                }
            ], QScreenerOperandType.Filter, QScreenerOperandValueType.Boolean);
        availableColumns["DESCRIPTIVE_02"] = CreateInstrumentsOperand(DESCRIPTIVE, "DESCRIPTIVE_02", "Descriptive 02",
            [
                new QScreenerSelectorParameter
                {
                    // Same pattern with the two-entry list and Tick as default.
                    Group = UNDERLYING,
                    Name = "Title",
                    Text = "Descriptive 02",
                    Type = QScreenerParameterType.Enum,
                    DefaultValue = typesWithTickTitleDefaultValue,
                    Variants = expressionOperatorsTitleSelectorVariantValues
                        .Select(value => new QScreenerSelectorItem
                        {
                            DisplayValue = value,
                            Value = value
                        }).ToArray()
                }
            ], QScreenerOperandType.Filter, QScreenerOperandValueType.Boolean);
    }

    /// <summary>
    /// Converts a selected value for a given parameter. Sector and industry keys map to their
    /// readable names; any other value that parses as an invariant-culture number becomes a double;
    /// everything else comes back unchanged. For example, MORNINGSTAR_SECTOR_CODE with "3" gives
    /// FINANCIAL_SERVICES, another parameter with "1.5" gives 1.5, and "abc" stays "abc".
    /// </summary>
    internal object GetParameterSelectorItemObjectValue(string parameterName, string value)
    {
        // The name is compared with the display-text constants, not with the parameter name Title.
        // The sector and industry checks come first, so a sector key such as "3" is never turned
        // into a number.
        if (parameterName == MORNINGSTAR_SECTOR_CODE)
        {
            if (morningstarSectorCodes.TryGetValue(value, out string? code))
            {
                return code;
            }
            // Unknown sector keys pass through as the original text.
            return value;
        }
        else if (parameterName == MORNINGSTAR_INDUSTRY_CODE)
        {
            if (morningstarIndustryCodes.TryGetValue(value, out string? title))
            {
                return title;
            }
            // Unknown industry keys pass through the same way.
            return value;
        }
        else if (double.TryParse(value, NumberStyles.Float, CultureInfo.InvariantCulture, out double number))
        {
            // NumberStyles.Float allows a sign, a decimal point, an exponent and surrounding
            // spaces but no thousands separator, so "1,000" stays a string. The trip through
            // decimal rounds the double to at most 15 significant digits, so 0.30000000000000004
            // comes back as 0.3.
            return (double)(decimal)number;
        }

        // Non-numeric text stays a string.
        return value;
    }

    /// <summary>
    /// Clear old stuff.
    /// </summary>
    public void Dispose()
    {
        // Clears the caches. The null-conditional calls cover an instance whose configuration was
        // never fetched.
        instruments?.Clear();
        availableDataPoints?.Clear();
        availableColumns?.Clear();

        if (client == null)
            return;

        // Pending requests are cancelled before the client is disposed. Later calls through this
        // instance hit a disposed client; the GET and POST helpers catch that, log it and return
        // null.
        client.CancelPendingRequests();
        client.Dispose();
    }

    /// <summary>
    /// Turns an IS_ON or IS_OFF comparison into one filter alternative. The operator picks the
    /// predicate, only IsNotTrue sets IsNot, and the right operand's Title value becomes the
    /// argument. For example, IsMoreThan gives gt with IsNot false, and IsNotTrue gives is with
    /// IsNot true.
    /// </summary>
    private static InstrumentalScreener.ExpressionFilter ParseExpression(QScreenerExpression expression)
    {
        // Args starts as an empty list, so a right operand without Title still yields an empty
        // list rather than null.
        InstrumentalScreener.ExpressionFilter filterExpression = new()
        {
            Args = []
        };

        // Without an operator, Predicate stays null and IsNot stays false.
        if (expression.Operator.HasValue)
        {
            // Operators outside the five listed cases keep Predicate at null, which PostAsync then
            // leaves out of the JSON.
            filterExpression.Predicate = expression.Operator switch
            {
                QScreenerExpressionCondition.IsTrue
                    or QScreenerExpressionCondition.IsNotTrue => "is",
                QScreenerExpressionCondition.IsLessThan => "lt",
                QScreenerExpressionCondition.IsMoreThan => "gt",
                QScreenerExpressionCondition.IsMoreThanOrEqual => "gte",
                QScreenerExpressionCondition.IsLessThanOrEqual => "lte",
                _ => filterExpression.Predicate
            };
            filterExpression.IsNot =
                expression.Operator == QScreenerExpressionCondition.IsNotTrue;

        }

        // Only a Title parameter on the right operand is used, and its ToString text is the
        // argument.
        if (expression.RightOperand.Parameters.TryGetValue("Title", out var titleValue))
            filterExpression.Args.Add(titleValue.ToString());

        return filterExpression;
    }

    /// <summary>
    /// GETs a URL and deserializes the body as T. Any exception while sending or reading is logged
    /// through the platform logger and default is returned, so callers see null instead of an
    /// exception.
    /// </summary>
    private async Task<T?> GetAsync<T>(string arbitraryUrl)
    {
        try
        {
            // The response is disposed only after ReadResponseAsync has finished, because that
            // call is awaited inside the using scope. Any status code reaches ReadResponseAsync,
            // and the body is deserialized whatever the status.
            using var request = await client.GetAsync(arbitraryUrl);
            return await ReadResponseAsync<T>(request);
        }
        catch (Exception ex)
        {
            Core.Instance.Loggers.Log(ex.Message, LoggingLevel.Error);
            return default;
        }
    }

    /// <summary>
    /// POSTs payload as compact JSON and reads the reply like GetAsync, with the same
    /// log-and-default handling.
    /// </summary>
    private async Task<T?> PostAsync<T>(string screenerUrl, object payload)
    {
        try
        {
            // Null properties are dropped from the JSON, so unset fields such as a missing display
            // name or predicate are not sent at all. Property names are written as declared, and
            // the body is marked as UTF-8 JSON.
            var content = new StringContent(
                JsonConvert.SerializeObject(payload, Formatting.None,
                    new JsonSerializerSettings { NullValueHandling = NullValueHandling.Ignore }), System.Text.Encoding.UTF8,
                "application/json");

            using var request = await client.PostAsync(screenerUrl, content);
            return await ReadResponseAsync<T>(request);
        }
        catch (Exception ex)
        {
            Core.Instance.Loggers.Log(ex.Message, LoggingLevel.Error);
            return default;
        }
    }

    /// <summary>
    /// Streams the body straight into Newtonsoft's deserializer rather than reading it into a
    /// string first. Newtonsoft falls back to case-insensitive property names, so camelCase JSON
    /// fills the PascalCase records. A deserialization error is logged and default returned.
    /// </summary>
    private async Task<T?> ReadResponseAsync<T>(HttpResponseMessage response)
    {
        try
        {
            using System.IO.Stream stream = await response.Content.ReadAsStreamAsync();

            using var jsonReader = new JsonTextReader(new StreamReader(stream));

            // An empty body deserializes to null, which callers treat as a failed call.
            return new JsonSerializer().Deserialize<T>(jsonReader);
        }
        catch (Exception ex)
        {
            Core.Instance.Loggers.Log(ex.Message, LoggingLevel.Error);
            return default;
        }
    }

    /// <summary>
    /// Rebuilds both lookups from a configuration reply: categories by Name and data points by
    /// Signature. A later duplicate key overwrites the earlier one. The response and both of its
    /// arrays are dereferenced directly, so they need to be non-null.
    /// </summary>
    private void ProcessInstrumentsResponse(Instrumental.Response? response)
    {
        // New dictionaries replace the old ones instead of being merged, so anything missing from
        // the new reply disappears.
        instruments = new Dictionary<string, Instrumental.InstrumentCategory>();

        foreach (var category in response.InstrumentCategories)
        {
            instruments[category.Name] = category;
        }

        availableDataPoints = new Dictionary<string, Instrumental.DataPoint>();

        foreach (var item in response.Datapoints)
        {
            availableDataPoints[item.Signature] = item;
        }
    }

    /// <summary>
    /// Yields the operands a picker can offer: the symbol filter always, the instrument type filter
    /// when the server has that category, and each local column whose signature appears among the
    /// server data points, in that dictionary's key order. It reads instruments and
    /// availableDataPoints during enumeration, so a configuration must have been processed first.
    /// </summary>
    public IEnumerable<QScreenerOperand> GetInstrumentsOperands()
    {
        // UNDERLYING carries no parameter definitions here; the screening method reads its Symbols
        // value.
        yield return new QScreenerOperand
        {
            Name = UNDERLYING,
            Group = DESCRIPTIVE,
            OperandType = QScreenerOperandType.Filter,
            ValueType = QScreenerOperandValueType.Boolean,
            Side = QScreenerOperandSide.Left
        };

        if (instruments.TryGetValue(INSTRUMENT_TYPE, out var instrumentCategory))
        {
            // Variants list the category's Types, each as both value and display text. The first
            // type is the default, or null when the list is empty.
            yield return new QScreenerOperand
            {
                Group = DESCRIPTIVE,
                Name = INSTRUMENT_TYPE,
                OperandType = QScreenerOperandType.Filter,
                Title = INSTRUMENT_TYPE,
                ValueType = QScreenerOperandValueType.Boolean,
                Side = QScreenerOperandSide.Left,
                Parameters =
                [
                    new QScreenerSelectorParameter
                    {
                        Group = UNDERLYING,
                        Name = "Title",
                        Text = INSTRUMENT_TYPE,
                        Variants = instrumentCategory.Types
                            .Select(type => new QScreenerSelectorItem
                            {
                                Value = type,
                                DisplayValue = type
                            }).ToArray(),
                        DefaultValue = instrumentCategory.Types.FirstOrDefault(),
                        Type = QScreenerParameterType.Enum
                    }
                ]
            };
        }

        // A column defined locally but absent from the server configuration is not offered, and
        // neither is a server data point without a local column.
        foreach (string availableSignature in availableDataPoints.Keys)
        {
            if (availableColumns.TryGetValue(availableSignature, out var dataPoint))
                yield return dataPoint;
        }
    }

    #endregion
}
