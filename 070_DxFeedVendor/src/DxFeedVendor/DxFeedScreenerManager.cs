/*
 * Connects the platform's screener model to a remote screener REST service. It fetches the
 * service's operand configuration, offers the operands it has a local description for, turns
 * filter expressions into snapshot requests and formats returned values. The private constructor
 * fills a fixed catalog of operand descriptions keyed by signature text. LoadOperandsAsync then
 * fills two caches from the config response, and GetAvailableOperands yields the catalog entries
 * whose signature the service also reported. SendFilterRequestAsync loads the config on first use,
 * maps each expression to datapoints, filters and selectors, and posts them; the request helpers
 * log HTTP and JSON failures and return a default result instead of throwing.
 */
namespace DxFeedVendor
{
    using global::DxFeedVendor.API.REST.Screener;
    using Newtonsoft.Json;
    using ScreenerDataModelsLibrary.Enums;
    using ScreenerDataModelsLibrary.Models.ScreenerOperands;
    using System;
    using System.Collections.Generic;
    using System.Globalization;
    using System.IO;
    using System.Linq;
    using System.Net.Http;
    using System.Text;
    using System.Threading.Tasks;
    using TradingPlatform.BusinessLayer;

    /// <summary>
    /// Owns one HttpClient and three operand dictionaries. Construction fixes the authorization
    /// header and fills the local catalog, but the two server-side caches stay null until
    /// LoadOperandsAsync runs. GetAvailableOperands depends on those caches, so it must not be
    /// called first. SendFilterRequestAsync checks the cache itself and loads on demand. Dispose
    /// empties the dictionaries and disposes the client, so the instance is not for reuse
    /// afterwards. No member synchronizes access. A reload assigns new dictionary instances rather
    /// than changing the old ones.
    /// </summary>
    internal class DxFeedScreenerManager : IDisposable
    {
        #region Constants

        /// <summary>
        /// Used in two places. It selects the config category whose Types feed the instrument-type
        /// selector in GetAvailableOperands, and it is sent as InstrumentCategory in every snapshot
        /// request. It must equal a category Name in the config response, or the instrument-type
        /// operand is not offered.
        /// </summary>
        private const string DEFAULT_INSTRUMENT_CATEGORY = "UNDERLYING";

        /// <summary>
        /// Group labels for catalog operands. They are only copied into QScreenerOperand.Group and
        /// are never part of a request sent to the service.
        /// </summary>
        private const string DESCRIPTIVE_OPERANDS_GROUP = "Descriptive";
        private const string PRICE_OPERANDS_GROUP = "Price";
        private const string VOLUME_OPERANDS_GROUP = "Volume";
        private const string VOLATILITY_OPERANDS_GROUP = "Volatility";
        private const string FUNDAMENTAL_OPERANDS_GROUP = "Fundamental";
        private const string TECHNICAL_INDICATOR_OPERANDS_GROUP = "Technical Indicator";

        /// <summary>
        /// Serves as both Name and Title of the instrument-type operand and as a case label in
        /// SendFilterRequestAsync. All three uses must stay equal, or instrument-type expressions
        /// stop turning into a type selector.
        /// </summary>
        private const string INSTRUMENT_TYPE_OPERAND_NAME = "Instrument type";
        /// <summary>
        /// These two strings are the Titles of the sector and industry selector operands.
        /// FormatOutputValue compares output names against the same strings, so renaming either
        /// title also turns off code-to-name translation for that column.
        /// </summary>
        private const string MORNINGSTAR_SECTOR_CODE_OPERAND_NAME = "Morningstar Sector Code";
        private const string MORNINGSTAR_INDUSTRY_CODE_OPERAND_NAME = "Morningstar Industry Code";
        /// <summary>
        /// Descriptions that tell apart two catalog entries sharing one Title, such as the
        /// candle-count and time-period forms of Historical Open Price.
        /// </summary>
        private const string BY_CANDLE_COUNT_DESCRIPTION = "By candle count";
        private const string BY_TIME_PERIOD_DESCRIPTION = "By time period";

        /// <summary>
        /// Config endpoint used when isDevConnection is true. It is a const, while its production
        /// counterpart is a mutable internal static field that other code in the assembly can
        /// reassign before a request is sent.
        /// </summary>
        private const string GET_OPERANDS_DEVELOPMENT_ENDPOINT = "https://rosso.dxfeed.com/scan/equity/api/config";
        internal static string GET_OPERANDS_PRODUCTION_ENDPOINT = "https://valpolicella.dxfeed.com/scan/equity/api/config";
        /// <summary>
        /// Snapshot endpoints follow the same pattern as the config pair. SendFilterRequestAsync
        /// picks one per request from isDevConnection.
        /// </summary>
        private const string GET_FILTERED_SNAPSHOT_DEVELOPMENT_ENDPOINT = "https://rosso.dxfeed.com/scan/equity/api/scanner/snapshot";
        internal static string GET_FILTERED_SNAPSHOT_PRODUCTION_ENDPOINT = "https://valpolicella.dxfeed.com/scan/equity/api/scanner/snapshot";

        /// <summary>
        /// Default SnapshotSize when a caller passes no count. The value is forwarded as given and
        /// no bound is checked here.
        /// </summary>
        private const int MAX_RESPONSE_COUNT = 100;

        #endregion Constants

        #region Private fields

        /// <summary>
        /// Config categories keyed by their Name. Null before the first Initialize, and replaced as
        /// a whole on every reload.
        /// </summary>
        private Dictionary<string, DxFeedScreenerInstrumentCategories> categoriesCache;

        /// <summary>
        /// Operands the service reported, keyed by their Signature string. These keys are matched
        /// against allowedOperands, and SendFilterRequestAsync looks up an expression operand's
        /// Name in them. So an expression must carry the full signature as its Name, not a short
        /// name. Null before Initialize, and empty when the config call failed.
        /// </summary>
        private Dictionary<string, DxFeedScreenerOperand> loadedOperandsCache;

        /// <summary>
        /// Local catalog keyed by signature, filled once in the constructor. A key must match the
        /// service's Signature text character for character, spaces and equals signs included. A
        /// catalog entry without a matching reported operand is never offered, and a reported
        /// operand with no entry here stays hidden too.
        /// </summary>
        private readonly Dictionary<string, QScreenerOperand> allowedOperands;

        /// <summary>
        /// One client shared by every GET and POST. Its DefaultRequestHeaders carry the
        /// authorization set by the public constructors, so all requests authenticate the same way.
        /// </summary>
        private readonly HttpClient httpClient;

        /// <summary>
        /// Chooses the development or production endpoint on each request. It is fixed at
        /// construction.
        /// </summary>
        private readonly bool isDevConnection;
        /// <summary>
        /// Sector code to display name. It supplies the sector selector's variants and the
        /// translation of returned codes in FormatOutputValue. The keys are the selector values
        /// that become filter arguments, so they have to stay in the form the service expects.
        /// </summary>
        private IDictionary<string, string> morningstarSectorCodes => new Dictionary<string, string>()
        {
            { "101", "Basic Materials" },
            { "102", "Consumer Cyclical" },
            { "103", "Financial Services" },
            { "104", "Real Estate" },
            { "205", "Consumer Defensive" },
            { "206", "Health Care" },
            { "207", "Utilities" },
            { "308", "Communication Services" },
            { "309", "Energy" },
            { "310", "Industrials" },
            { "311", "Technology" },
        };
        /// <summary>
        /// Listing-place selector data. The default is also the first entry of the variant array.
        /// </summary>
        private readonly string defaultExchange = "XNAS";
        private readonly string[] availableExchanges = new string[]
        {
            "XNAS", "ARCX", "BATS", "BATY", "EDGA", "EDGX", "EPRL", "IEXG", "LTSE", "MEMX", "XADF", "XASE", "XBOS", "XCHI", "XCIS", "XNYS",
            "XPSX"
        };
        /// <summary>
        /// Currency selector data. Both values are shown and sent unchanged.
        /// </summary>
        private readonly string defaultAsset = "USD";
        private readonly string[] availableAssets = new string[]
        {
            "USD", "EUR"
        };
        /// <summary>
        /// Default selections for the sector and industry selectors. Each is a key present in its
        /// own table.
        /// </summary>
        private readonly string defaultSectorCode = "101"; // Basic Materials
        private readonly string defaultIndustry = "10110010"; // Agricultural Inputs
        /// <summary>
        /// Industry code to display name, with eight-character numeric string keys. It feeds the
        /// industry selector's variants and FormatOutputValue. A returned code that is missing here
        /// is passed through raw.
        /// </summary>
        private IDictionary<string, string> morningstarIndustryCodes = new Dictionary<string, string>
        {
            ["10110010"] = "Agricultural Inputs",
            ["10120010"] = "Building Materials",
            ["10130010"] = "Chemicals",
            ["10130020"] = "Specialty Chemicals",
            ["10140010"] = "Lumber & Wood Production",
            ["10140020"] = "Paper & Paper Products",

            ["10150010"] = "Aluminum",
            ["10150020"] = "Copper",
            ["10150030"] = "Other Industrial Metals & Mining",
            ["10150040"] = "Gold",
            ["10150050"] = "Silver",
            ["10150060"] = "Other Precious Metals & Mining",
            ["10160010"] = "Coking Coal",
            ["10160020"] = "Steel",

            ["10200010"] = "Auto & Truck Dealerships",
            ["10200020"] = "Auto Manufacturers",
            ["10200030"] = "Auto Parts",
            ["10200040"] = "Recreational Vehicles",

            ["10220010"] = "Furnishings, Fixtures & Appliances",
            ["10230010"] = "Residential Construction",
            ["10240010"] = "Textile Manufacturing",
            ["10240020"] = "Apparel Manufacturing",
            ["10240030"] = "Footwear & Accessories",
            ["10250010"] = "Packaging & Containers",

            ["10260010"] = "Personal Services",

            ["10270010"] = "Restaurants",

            ["10280010"] = "Apparel Retail",
            ["10280020"] = "Department Stores",
            ["10280030"] = "Home Improvement Retail",
            ["10280040"] = "Luxury Goods",
            ["10280050"] = "Internet Retail",
            ["10280060"] = "Specialty Retail",

            ["10290010"] = "Gambling",
            ["10290020"] = "Leisure",
            ["10290030"] = "Lodging",
            ["10290040"] = "Resorts & Casinos",
            ["10290050"] = "Travel Services",

            ["10310010"] = "Asset Management",

            ["10320010"] = "Banks-Diversified",
            ["10320020"] = "Banks-Regional",
            ["10320030"] = "Mortgage Finance",

            ["10330010"] = "Capital Markets",
            ["10330020"] = "Financial Data & Stock Exchanges",

            ["10340010"] = "Insurance-Life",
            ["10340020"] = "Insurance-Property & Casualty",
            ["10340030"] = "Insurance-Reinsurance",
            ["10340040"] = "Insurance-Specialty",
            ["10340050"] = "Insurance Brokers",
            ["10340060"] = "Insurance-Diversified",

            ["10350010"] = "Shell Companies",
            ["10350020"] = "Financial Conglomerates",

            ["10360010"] = "Credit Services",

            ["10410010"] = "Real Estate-Development",
            ["10410020"] = "Real Estate Services",
            ["10410030"] = "Real Estate-Diversified",

            ["10420010"] = "REIT-Healthcare Facilities",
            ["10420020"] = "REIT-Hotel & Motel",
            ["10420030"] = "REIT-Industrial",
            ["10420040"] = "REIT-Office",
            ["10420050"] = "REIT-Residential",
            ["10420060"] = "REIT-Retail",
            ["10420070"] = "REIT-Mortgage",
            ["10420080"] = "REIT-Specialty",
            ["10420090"] = "REIT-Diversified",

            ["20510010"] = "Beverages-Brewers",
            ["20510020"] = "Beverages-Wineries & Distilleries",
            ["20520010"] = "Beverages-Non-Alcoholic",
            ["20525010"] = "Confectioners",
            ["20525020"] = "Farm Products",
            ["20525030"] = "Household & Personal Products",
            ["20525040"] = "Packaged Foods",

            ["20540010"] = "Education & Training Services",

            ["20550010"] = "Discount Stores",
            ["20550020"] = "Food Distribution",
            ["20550030"] = "Grocery Stores",

            ["20560010"] = "Tobacco",

            ["20610010"] = "Biotechnology",
            ["20620010"] = "Drug Manufacturers-General",
            ["20620020"] = "Drug Manufacturers-Specialty & Generic",
            ["20630010"] = "Healthcare Plans",

            ["20645010"] = "Medical Care Facilities",
            ["20645020"] = "Pharmaceutical Retailers",
            ["20645030"] = "Health Information Services",

            ["20650010"] = "Medical Devices",
            ["20650020"] = "Medical Instruments & Supplies",

            ["20660010"] = "Diagnostics & Research",

            ["20670010"] = "Medical Distribution",

            ["20710010"] = "Utilities-Independent Power Producers",
            ["20710020"] = "Utilities-Renewable",
            ["20720010"] = "Utilities-Regulated Water",
            ["20720020"] = "Utilities-Regulated Electric",
            ["20720030"] = "Utilities-Regulated Gas",
            ["20720040"] = "Utilities-Diversified",

            ["30810010"] = "Telecom Services",

            ["30820010"] = "Advertising Agencies",
            ["30820020"] = "Publishing",
            ["30820030"] = "Broadcasting",
            ["30820040"] = "Entertainment",

            ["30830010"] = "Internet Content & Information",
            ["30830020"] = "Electronic Gaming & Multimedia",

            ["30910010"] = "Oil & Gas Drilling",
            ["30910020"] = "Oil & Gas E&P",
            ["30910030"] = "Oil & Gas Integrated",
            ["30910040"] = "Oil & Gas Midstream",
            ["30910050"] = "Oil & Gas Refining & Marketing",
            ["30910060"] = "Oil & Gas Equipment & Services",

            ["30920010"] = "Thermal Coal",
            ["30920020"] = "Uranium",

            ["31010010"] = "Aerospace & Defense",

            ["31020010"] = "Specialty Business Services",
            ["31020020"] = "Consulting Services",
            ["31020030"] = "Rental & Leasing Services",
            ["31020040"] = "Security & Protection Services",
            ["31020050"] = "Staffing & Employment Services",

            ["31030010"] = "Conglomerates",

            ["31040010"] = "Engineering & Construction",
            ["31040020"] = "Infrastructure Operations",
            ["31040030"] = "Building Products & Equipment",

            ["31050010"] = "Farm & Heavy Construction Machinery",

            ["31060010"] = "Industrial Distribution",

            ["31070010"] = "Business Equipment & Supplies",
            ["31070020"] = "Specialty Industrial Machinery",
            ["31070030"] = "Metal Fabrication",
            ["31070040"] = "Pollution & Treatment Controls",
            ["31070050"] = "Tools & Accessories",
            ["31070060"] = "Electrical Equipment & Parts",

            ["31080010"] = "Airports & Air Services",
            ["31080020"] = "Airlines",
            ["31080030"] = "Railroads",
            ["31080040"] = "Marine Shipping",
            ["31080050"] = "Trucking",
            ["31080060"] = "Integrated Freight & Logistics",

            ["31090010"] = "Waste Management",

            ["31110010"] = "Information Technology Services",
            ["31110020"] = "Software-Application",
            ["31110030"] = "Software-Infrastructure",

            ["31120010"] = "Communication Equipment",
            ["31120020"] = "Computer Hardware",
            ["31120030"] = "Consumer Electronics",
            ["31120040"] = "Electronic Components",
            ["31120050"] = "Electronics & Computer Distribution",
            ["31120060"] = "Scientific & Technical Instruments",

            ["31130010"] = "Semiconductor Equipment & Materials",
            ["31130020"] = "Semiconductors",
            ["31130030"] = "Solar",
        };

        #endregion Private fields

        #region Ctor

        /// <summary>
        /// Shared setup for both public constructors: it stores the endpoint switch, creates the
        /// client and fills the catalog. PopulateAllowedOperands runs here, so the catalog exists
        /// before any public method can be called.
        /// </summary>
        private DxFeedScreenerManager(bool isDevConnection)
        {
            this.isDevConnection = isDevConnection;
            this.allowedOperands = new Dictionary<string, QScreenerOperand>();
            this.httpClient = new HttpClient();

            this.PopulateAllowedOperands();
        }

        public DxFeedScreenerManager(string login, string password, bool isDevConnection)
            : this(isDevConnection)
        {
            // Basic scheme: the header value is the Base64 form of login, colon, password. For
            // login a and password b, the text a:b becomes YTpi, so the header reads Basic YTpi.
            string credentials = Convert.ToBase64String(Encoding.Default.GetBytes($"{login}:{password}"));
            this.httpClient.DefaultRequestHeaders.Authorization = new System.Net.Http.Headers.AuthenticationHeaderValue("Basic", credentials);
        }

        /// <summary>
        /// Bearer form: the token goes into the Authorization header exactly as given, with no
        /// check on its content.
        /// </summary>
        public DxFeedScreenerManager(string accessToken, bool isDevConnection)
            : this(isDevConnection)
        {
            this.httpClient = new HttpClient();
            this.httpClient.DefaultRequestHeaders.Authorization = new System.Net.Http.Headers.AuthenticationHeaderValue("Bearer", accessToken);
        }

        #endregion Ctor

        #region Public methods

        /// <summary>
        /// Fetches the config, rebuilds both caches and returns the filtered operand sequence. A
        /// failed request gives a null response, which Initialize turns into empty caches. In that
        /// case the caller gets only the symbol collection operand, the one entry that needs no
        /// config. The returned sequence is lazy, so it reflects the caches when it is enumerated,
        /// not when this method returns.
        /// </summary>
        public async Task<IEnumerable<QScreenerOperand>> LoadOperandsAsync()
        {
            string getOperandsEndpoint = this.isDevConnection ? GET_OPERANDS_DEVELOPMENT_ENDPOINT : GET_OPERANDS_PRODUCTION_ENDPOINT;
            var response = await this.SendGetRequest<DxFeedScreenerOperandsResponce>(getOperandsEndpoint);
            // Must run before GetAvailableOperands is enumerated, because the iterator reads both
            // caches without null checks.
            this.Initialize(response);
            return this.GetAvailableOperands();
        }

        /// <summary>
        /// Built with yield return, so nothing runs until enumeration. It reads categoriesCache and
        /// loadedOperandsCache without null checks. Enumerating before any load yields the symbol
        /// collection operand and then throws at the category lookup. Order of the output: the
        /// symbol collection operand, then the instrument-type selector if the category exists,
        /// then catalog entries in loadedOperandsCache iteration order.
        /// </summary>
        public IEnumerable<QScreenerOperand> GetAvailableOperands()
        {
            // Always yielded first, and it needs no config. Its Name is the case label under which
            // SendFilterRequestAsync reads an instrumentIds parameter and collects the ids into a
            // symbol selector. No Parameters are declared on it here.
            yield return new QScreenerOperand
            {
                Name = "SymbolIdCollectionOperand",
                Group = DESCRIPTIVE_OPERANDS_GROUP,
                OperandType = QScreenerOperandType.Filter,
                ValueType = QScreenerOperandValueType.String,
                Side = QScreenerOperandSide.Undefined
            };

            // Offered only when the config contains the default category. Its choices are that
            // category's Types, each shown and sent as the same string.
            if (this.categoriesCache.TryGetValue(DEFAULT_INSTRUMENT_CATEGORY, out var instrumentCategory))
            {
                yield return new QScreenerOperand
                {
                    Group = DESCRIPTIVE_OPERANDS_GROUP,
                    Name = INSTRUMENT_TYPE_OPERAND_NAME,
                    OperandType = QScreenerOperandType.Filter,
                    Title = INSTRUMENT_TYPE_OPERAND_NAME,
                    ValueType = QScreenerOperandValueType.String,
                    Side = QScreenerOperandSide.Undefined,
                    Parameters = new[]
                    {
                        new QScreenerSelectorParameter
                        {
                            // The Name Value matches the key that SendFilterRequestAsync reads for
                            // instrument-type expressions; the chosen string becomes one value of
                            // the type selector. DefaultValue uses FirstOrDefault, so an empty
                            // Types list gives a selector with no variants and a null default.
                            Group = "main",
                            Name = "Value",
                            Text = INSTRUMENT_TYPE_OPERAND_NAME,
                            Type = QScreenerParameterType.Selector,
                            Variants = instrumentCategory.Types.Select(t => new QScreenerSelectorItem
                            {
                                Value = t,
                                DisplayValue = t,
                            }).ToArray(),
                            DefaultValue = instrumentCategory.Types.FirstOrDefault(),
                        },
                    },
                };
            }

            // Intersection step. Each reported operand is looked up in the catalog by its
            // Signature, and only catalog hits are yielded. So the result always carries the local
            // titles and parameter definitions, never a description from the service.
            foreach (var operand in this.loadedOperandsCache)
            {
                if (this.allowedOperands.TryGetValue(operand.Key, out var innerOperand))
                {
                    yield return innerOperand;
                }
            }
        }

        /// <summary>
        /// Sends one request per expression list, awaiting each before starting the next. Responses
        /// that are null or have null Entries are dropped. The returned list can therefore be
        /// shorter than the input, and its positions need not line up with the input lists. An
        /// empty array gives an empty list.
        /// </summary>
        public async Task<IList<DxFeedScreenerFilterResponce>> SendFilterRequestAsync(QScreenerExpressionList[] expressionLists, int maxResponceCount = MAX_RESPONSE_COUNT)
        {
            var result = new List<DxFeedScreenerFilterResponce>();
            foreach (var expressionList in expressionLists)
            {
                // The first inner call can trigger the config load, and later calls reuse the
                // cache.
                var innerResult = await this.SendFilterRequestAsync(expressionList, maxResponceCount);
                if (innerResult?.Entries != null)
                {
                    result.Add(innerResult);
                }
            }
            return result.ToList();
        }

        /// <summary>
        /// Turns one expression list into a snapshot request and posts it. Each datapoint is listed
        /// once, and filters refer to datapoints by index. Symbol and type expressions become
        /// selectors instead of filters. Expressions that cannot be mapped are skipped without an
        /// error. So a list that maps to nothing still sends a request for the default category
        /// with no filters or selectors. Returns null or default when sending or parsing fails.
        /// </summary>
        public async Task<DxFeedScreenerFilterResponce> SendFilterRequestAsync(QScreenerExpressionList expressionList, int maxResponceCount = MAX_RESPONSE_COUNT)
        {
            // Loads on first use. A failed load leaves an empty cache, so the next call tries
            // again and pays for another config request each time the service cannot be reached.
            if (this.loadedOperandsCache == null || this.loadedOperandsCache.Count == 0)
            {
                await this.LoadOperandsAsync();
            }

            // Every list starts empty rather than null, so it is always written to the JSON;
            // SendPostRequest drops only null-valued properties. No sorter is ever added to
            // Sorters. SnapshotSize comes from the caller, and AllAsOutputs is set on every
            // request.
            var request = new DxFeedScreenerFilterRequest
            {
                InstrumentCategory = DEFAULT_INSTRUMENT_CATEGORY,
                DataPoints = new List<DxFeedScreenerDatapoint>(),
                Selectors = new List<DxFeedScreenerSelector>(),
                Filters = new List<DxFeedScreenerFilter>(),
                Sorters = new List<object>(),
                Options = new DxFeedScreenerOption
                {
                    SnapshotSize = maxResponceCount,
                    AllAsOutputs = true,
                },

            };

            // symbols and types are sets, so repeated ids or types collapse into one selector
            // value. queriedDatapointsMap maps a datapoint key to its index in request.DataPoints.
            var symbols = new HashSet<string>();
            var types = new HashSet<string>();
            var queriedDatapointsMap = new Dictionary<string, int>();

            // expressionList.Expressions must be non-null; each expression is handled on its own
            // and none affects another except through shared datapoints and selectors.
            foreach (var expression in expressionList.Expressions)
            {
                // Two-operand comparisons. Only a right operand named Custom number or Custom
                // string becomes a filter. Any other right operand is passed over by the continue
                // below, so comparisons between two named operands are not sent.
                if (expression.RightOperand != null)
                {
                    if (expression.RightOperand.Name.Equals("Custom number") || expression.RightOperand.Name.Equals("Custom string"))
                    {
                        var leftDatapoint = this.CreateScreenerDataPoint(expression.LeftOperand);
                        // Deduplicates by Expr. The new index is the map's count before insertion,
                        // and that equals the datapoint's position in request.DataPoints because
                        // each new key adds exactly one datapoint. Example: price, then an rsi
                        // call, then price again gives indices 0, 1 and 0, and only two datapoints
                        // are sent.
                        if (!queriedDatapointsMap.TryGetValue(leftDatapoint.Expr, out var leftOperandIndex))
                        {
                            queriedDatapointsMap[leftDatapoint.Expr] = leftOperandIndex = queriedDatapointsMap.Count;
                            request.DataPoints.Add(leftDatapoint);
                        }
                        // One filter per expression, with a single alternative holding the
                        // comparison symbol and the custom value from CreateAlternativeItem.
                        request.Filters.Add(new DxFeedScreenerFilter
                        {
                            Datapoint = leftOperandIndex,
                            Alternatives = new List<DxFeedScreenerFilterAlternative>
                            {
                               CreateAlternativeItem(expression),
                            }
                        });
                        continue;
                    }
                    continue;
                }

                // Single-operand expressions branch on the left operand's Name. The symbol
                // collection and instrument type become selectors, and anything else becomes an
                // equality filter.
                switch (expression.LeftOperand.Name)
                {
                    case "SymbolIdCollectionOperand":
                        // The ids must sit in an instrumentIds parameter typed as
                        // IEnumerable<string>. A lone string does not qualify, since string
                        // implements IEnumerable<char>, so such an expression is skipped.
                        // Parameters must be non-null here.
                        if (!expression.LeftOperand.Parameters.TryGetValue("instrumentIds", out var instrumentIdsObj)
                            || !(instrumentIdsObj is IEnumerable<string> instrumentIds))
                        {
                            continue;
                        }

                        foreach (var instrumentId in instrumentIds)
                        {
                            symbols.Add(instrumentId);
                        }

                        continue;
                    case INSTRUMENT_TYPE_OPERAND_NAME:
                        // Reads the Value set through the instrument-type selector, and only a
                        // string counts. Each such expression adds one type, and all types end up
                        // in a single type selector.
                        if (!expression.LeftOperand.Parameters.TryGetValue("Value", out var typesStringObj)
                        || !(typesStringObj is string typesString))
                        {
                            continue;
                        }

                        types.Add(typesString);
                        continue;
                    default:
                        var name = expression.LeftOperand.Name;

                        // A plain operand must be known to the loaded config and carry exactly one
                        // parameter, named Value. A null Parameters fails the count check, because
                        // null is not equal to 1. An expression carrying candleCount, candlePeriod
                        // and session has three parameters, so it is skipped here and can only be
                        // filtered through a custom right operand.
                        if (!this.loadedOperandsCache.TryGetValue(name, out var operand)
                            || expression.LeftOperand.Parameters?.Count != 1
                            || !expression.LeftOperand.Parameters.TryGetValue("Value", out var filterValueObj))
                        {
                            continue;
                        }

                        // Keyed by the service's Name, not by the signature.
                        // CreateScreenerDataPoint uses the same Name as Expr for operands passed
                        // without parameters. So a plain filter and a custom comparison on the
                        // same operand share one datapoint.
                        if (!queriedDatapointsMap.TryGetValue(operand.Name, out var operandIndex))
                        {
                            queriedDatapointsMap[operand.Name] = operandIndex = queriedDatapointsMap.Count;
                            var dataPoint = new DxFeedScreenerDatapoint { Expr = operand.Name };
                            // The datapoint Name is the catalog Title when there is one. Otherwise
                            // it stays null and is left out of the JSON.
                            if (this.allowedOperands.TryGetValue(name, out var innerOperand))
                            {
                                dataPoint.Name = innerOperand.Title;
                            }
                            request.DataPoints.Add(dataPoint);
                        }

                        // Single-operand expressions always become an equality test against the
                        // selected value, and expression.Operator is not read in this branch. The
                        // value is turned into text with ToString, which uses the current culture
                        // for numeric values.
                        request.Filters.Add(new DxFeedScreenerFilter
                        {
                            Datapoint = operandIndex,
                            Alternatives = new List<DxFeedScreenerFilterAlternative>
                            {
                                new DxFeedScreenerFilterAlternative
                                {
                                    Predicate = "==",
                                    IsNot = false,
                                    Args = new List<string> { filterValueObj.ToString()},
                                },
                            }
                        });

                        continue;
                }
            }

            // The symbol selector is added only when at least one id was collected; otherwise the
            // request is not narrowed by symbol.
            if (symbols.Count > 0)
            {
                request.Selectors.Add(new DxFeedScreenerSymbolSelector
                {
                    Values = symbols.ToArray(),
                });
            }

            // The type selector is added only when at least one type string was collected.
            if (types.Count > 0)
            {
                request.Selectors.Add(new DxFeedScreenerTypeSelector
                {
                    Values = types.ToArray(),
                });
            }

            string url = this.isDevConnection ? GET_FILTERED_SNAPSHOT_DEVELOPMENT_ENDPOINT : GET_FILTERED_SNAPSHOT_PRODUCTION_ENDPOINT;
            // Returns whatever SendPostRequest produces, which is default on any failure.
            return await this.SendPostRequest<DxFeedScreenerFilterResponce>(url, request);
        }

        #endregion Public methods

        #region Private methods

        /// <summary>
        /// GET helper. The using disposes the response after its body has been read. Any exception
        /// from sending is logged by its message alone, and default(T) is returned.
        /// </summary>
        private async Task<T> SendGetRequest<T>(string url)
        {
            try
            {
                using var responce = await this.httpClient.GetAsync(url);
                // ReadResponce parses the body whatever the HTTP status, so the result for an
                // error status depends only on the body's shape.
                return await this.ReadResponce<T>(responce);
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex.Message, LoggingLevel.Error);
                return default(T);
            }
        }

        /// <summary>
        /// POST helper. It serializes bodyRequest without indentation and skips null-valued
        /// properties. So unset fields, such as a datapoint Name without a catalog title or a
        /// Predicate for an unmapped operator, never reach the service. The body is sent as UTF-8
        /// JSON. Failures are logged and yield default(T).
        /// </summary>
        private async Task<T> SendPostRequest<T>(string url, object bodyRequest)
        {
            try
            {
                var stringContent = new StringContent(JsonConvert.SerializeObject(bodyRequest, Formatting.None,
                            new JsonSerializerSettings { NullValueHandling = NullValueHandling.Ignore }),
                    Encoding.UTF8,
                    "application/json");
                using var responce = await this.httpClient.PostAsync(url, stringContent);
                return await this.ReadResponce<T>(responce);
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex.Message, LoggingLevel.Error);
                return default(T);
            }
        }

        /// <summary>
        /// Deserializes straight from the response stream with default serializer settings, without
        /// first reading the body into a string. Its own catch handles read and parse errors. The
        /// callers' catch blocks therefore see sending errors and, for POST, serialization errors.
        /// </summary>
        private async Task<T> ReadResponce<T>(HttpResponseMessage httpResponse)
        {
            try
            {
                using var stream = await httpResponse.Content.ReadAsStreamAsync();
                using var jsonReader = new JsonTextReader(new StreamReader(stream));
                return new JsonSerializer().Deserialize<T>(jsonReader);
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex.Message, LoggingLevel.Error);
                return default(T);
            }
        }

        /// <summary>
        /// Builds the datapoint for a left operand compared with a custom value. Name starts as the
        /// catalog Title, or as empty when the operand is not in the catalog. When the operand is
        /// loaded and has parameters, Expr becomes a call on the service's Name with each parameter
        /// the service also declares, and Name gets the raw values in parentheses. Without
        /// parameters, Expr is the service's Name; for an unknown operand, it is the expression's
        /// own Name.
        /// </summary>
        private DxFeedScreenerDatapoint CreateScreenerDataPoint(QScreenerFilterOperand operand)
        {
            var dxFeedOperand = new DxFeedScreenerDatapoint();

            var name = string.Empty;
            if (this.allowedOperands.TryGetValue(operand.Name, out var qOperand))
            {
                name = qOperand.Title;
            }

            // operand.Parameters must be non-null, because Count is read without a check.
            if (this.loadedOperandsCache.TryGetValue(operand.Name, out var loadedOperand)
                   && operand.Parameters.Count > 0)
            {
                var args = new List<string>();
                var values = new List<object>();
                foreach (var item in operand.Parameters)
                {
                    // Parameters are matched to the service's declared parameters by exact,
                    // case-sensitive Name. Parameters the service does not declare are dropped
                    // from both Expr and Name. Argument order follows operand.Parameters, not the
                    // service's declaration order.
                    var dxFeedParameter = loadedOperand.Parameters.FirstOrDefault(p => p.Name.Equals(item.Key));
                    if (dxFeedParameter != null)
                    {
                        // String-typed parameters are wrapped in double quotes, and others are
                        // written as they are. Say the service's Name is open, candleCount is
                        // typed as a number and the other two parameters as strings. Then 5, 1m
                        // and all give Expr open(candleCount=5,candlePeriod="1m",session="all"),
                        // and Name becomes Historical Open Price (5,1m,all).
                        string formattedValue = dxFeedParameter.Type == DxFeedScreenerValueType.String
                            ? $"\"{item.Value}\""
                            : $"{item.Value}";
                        values.Add(item.Value);
                        args.Add(item.Key + "=" + formattedValue);
                    }
                }
                var parameters = string.Join(",", args);
                dxFeedOperand.Expr = $"{loadedOperand.Name}({parameters})";
                // With no catalog title, name starts empty, so the result begins with a space, as
                // in " (5,1m,all)".
                name = name + $" ({string.Join(",", values)})";
            }
            else if (loadedOperand != null)
            {
                dxFeedOperand.Expr = loadedOperand.Name;
            }
            else
            {
                // Unknown operands are sent with the expression's Name unchanged as Expr.
                dxFeedOperand.Expr = operand.Name;
            }

            dxFeedOperand.Name = name;

            return dxFeedOperand;
        }

        /// <summary>
        /// Rebuilds both caches from the config response, replacing any earlier contents. This
        /// method accepts a null response, which leaves both caches empty.
        /// Later entries with the same name or signature overwrite earlier ones.
        /// </summary>
        private void Initialize(DxFeedScreenerOperandsResponce operandsResponce)
        {
            // Assigns new dictionaries instead of clearing the old ones. An enumeration of
            // GetAvailableOperands already running keeps reading the instance it started with.
            this.categoriesCache = new Dictionary<string, DxFeedScreenerInstrumentCategories>();
            foreach (var instrumentCategory in operandsResponce?.InstrumentCategories ?? Enumerable.Empty<DxFeedScreenerInstrumentCategories>())
            {
                this.categoriesCache[instrumentCategory.Name] = instrumentCategory;
            }

            this.loadedOperandsCache = new Dictionary<string, DxFeedScreenerOperand>();
            foreach (var datapoint in operandsResponce?.Datapoints ?? Enumerable.Empty<DxFeedScreenerOperand>())
            {
                // Keyed by Signature, so the keys line up with the allowedOperands keys and with
                // the operand Names that expressions carry.
                this.loadedOperandsCache[datapoint.Signature] = datapoint;
            }
        }

        /// <summary>
        /// Fills the catalog once, from the constructor. Each entry writes the same signature text
        /// twice, as the dictionary key and as the Name argument. Lookups in GetAvailableOperands
        /// and SendFilterRequestAsync use that text, so both copies must be edited together. Unless
        /// told otherwise, CreateDefaultOperand makes a Value operand of type Double. The selector
        /// entries pass Filter and String. Assigning through the indexer means a repeated key keeps
        /// the last definition instead of throwing.
        /// </summary>
        private void PopulateAllowedOperands()
        {
            // Parameterless price values, requested from the service directly by signature.
            this.allowedOperands[$"price: number"] = CreateDefaultOperand(PRICE_OPERANDS_GROUP, "price: number", "Latest Price");
            this.allowedOperands[$"dayVwap: number"] = CreateDefaultOperand(PRICE_OPERANDS_GROUP, "dayVwap: number", "Day VWAP");
            this.allowedOperands[$"dayTurnover: number"] = CreateDefaultOperand(PRICE_OPERANDS_GROUP, "dayTurnover: number", "Day Turnover");
            this.allowedOperands[$"dayPriceRange: number"] = CreateDefaultOperand(PRICE_OPERANDS_GROUP, "dayPriceRange: number", "Day Price Range");
            this.allowedOperands[$"dayPriceRangeRatio: number"] = CreateDefaultOperand(PRICE_OPERANDS_GROUP, "dayPriceRangeRatio: number", "Day Price Range Ratio");

            this.allowedOperands[$"changeFromPostMarket: number"] = CreateDefaultOperand(PRICE_OPERANDS_GROUP, "changeFromPostMarket: number", "Change from Post-Market");
            this.allowedOperands[$"changeFromPostMarketRatio: number"] = CreateDefaultOperand(PRICE_OPERANDS_GROUP, "changeFromPostMarketRatio: number", "Change from Post-Market Ratio");

            // Paired entries: each indicator appears once with a candleCount parameter and once
            // with a timePeriod parameter, under the same Title and told apart by Description. The
            // time-period form passes false to CreateCandlePeriodParameter, so its label reads
            // Candle period next to Time period. The signatures differ in small ways: the open
            // pair puts an equals sign after timePeriod, while later pairs do not. Each key must
            // equal the service's Signature exactly.
            this.allowedOperands[$"open(candleCount: number =, candlePeriod: string, session: string =): number"] = CreateDefaultOperand(PRICE_OPERANDS_GROUP, "open(candleCount: number =, candlePeriod: string, session: string =): number", "Historical Open Price",
                new[] { CreateCandleCountParameter(), CreateCandlePeriodParameter(), CreateSessionParameter() },
                description: BY_CANDLE_COUNT_DESCRIPTION);

            this.allowedOperands[$"open(timePeriod: string =, candlePeriod: string, session: string =): number"] = CreateDefaultOperand(PRICE_OPERANDS_GROUP, "open(timePeriod: string =, candlePeriod: string, session: string =): number", "Historical Open Price",
                new[] { CreateTimePeriodParameter(), CreateCandlePeriodParameter(false), CreateSessionParameter() },
                description: BY_TIME_PERIOD_DESCRIPTION);

            this.allowedOperands[$"high(candleCount: number =, candlePeriod: string, session: string =): number"] = CreateDefaultOperand(PRICE_OPERANDS_GROUP, "high(candleCount: number =, candlePeriod: string, session: string =): number", "Historical High Price",
                new[] { CreateCandleCountParameter(), CreateCandlePeriodParameter(), CreateSessionParameter() },
                description: BY_CANDLE_COUNT_DESCRIPTION);

            this.allowedOperands[$"high(timePeriod: string, candlePeriod: string, session: string =): number"] = CreateDefaultOperand(PRICE_OPERANDS_GROUP, "high(timePeriod: string, candlePeriod: string, session: string =): number", "Historical High Price",
                new[] { CreateTimePeriodParameter(), CreateCandlePeriodParameter(false), CreateSessionParameter() },
                description: BY_TIME_PERIOD_DESCRIPTION);

            this.allowedOperands[$"low(candleCount: number =, candlePeriod: string, session: string =): number"] = CreateDefaultOperand(PRICE_OPERANDS_GROUP, "low(candleCount: number =, candlePeriod: string, session: string =): number", "Historical Low Price",
                new[] { CreateCandleCountParameter(), CreateCandlePeriodParameter(), CreateSessionParameter() },
                description: BY_CANDLE_COUNT_DESCRIPTION);

            this.allowedOperands[$"low(timePeriod: string, candlePeriod: string, session: string =): number"] = CreateDefaultOperand(PRICE_OPERANDS_GROUP, "low(timePeriod: string, candlePeriod: string, session: string =): number", "Historical Low Price",
                new[] { CreateTimePeriodParameter(), CreateCandlePeriodParameter(false), CreateSessionParameter() },
                description: BY_TIME_PERIOD_DESCRIPTION);

            this.allowedOperands[$"close(candleCount: number =, candlePeriod: string, session: string =): number"] = CreateDefaultOperand(PRICE_OPERANDS_GROUP, "close(candleCount: number =, candlePeriod: string, session: string =): number", "Historical Close Price",
                new[] { CreateCandleCountParameter(), CreateCandlePeriodParameter(), CreateSessionParameter() },
                description: BY_CANDLE_COUNT_DESCRIPTION);

            this.allowedOperands[$"close(timePeriod: string, candlePeriod: string, session: string =): number"] = CreateDefaultOperand(PRICE_OPERANDS_GROUP, "close(timePeriod: string, candlePeriod: string, session: string =): number", "Historical Close Price",
                new[] { CreateTimePeriodParameter(), CreateCandlePeriodParameter(false), CreateSessionParameter() },
                description: BY_TIME_PERIOD_DESCRIPTION);

            this.allowedOperands[$"closeAvg(candleCount: number =, candlePeriod: string, session: string =): number"] = CreateDefaultOperand(PRICE_OPERANDS_GROUP, "closeAvg(candleCount: number =, candlePeriod: string, session: string =): number", "Average Historical Close Price",
                new[] { CreateCandleCountParameter(), CreateCandlePeriodParameter(), CreateSessionParameter() },
                description: BY_CANDLE_COUNT_DESCRIPTION);

            this.allowedOperands[$"closeAvg(timePeriod: string, candlePeriod: string, session: string =): number"] = CreateDefaultOperand(PRICE_OPERANDS_GROUP, "closeAvg(timePeriod: string, candlePeriod: string, session: string =): number", "Average Historical Close Price",
                new[] { CreateTimePeriodParameter(), CreateCandlePeriodParameter(false), CreateSessionParameter() },
                description: BY_TIME_PERIOD_DESCRIPTION);

            this.allowedOperands[$"vwap(candleCount: number =, candlePeriod: string, session: string =): number"] = CreateDefaultOperand(PRICE_OPERANDS_GROUP, "vwap(candleCount: number =, candlePeriod: string, session: string =): number", "Historical Volume-Weighted Average Price",
                new[] { CreateCandleCountParameter(), CreateCandlePeriodParameter(), CreateSessionParameter() },
                description: BY_CANDLE_COUNT_DESCRIPTION);

            this.allowedOperands[$"vwap(timePeriod: string, candlePeriod: string, session: string =): number"] = CreateDefaultOperand(PRICE_OPERANDS_GROUP, "vwap(timePeriod: string, candlePeriod: string, session: string =): number", "Historical Volume-Weighted Average Price",
                new[] { CreateTimePeriodParameter(), CreateCandlePeriodParameter(false), CreateSessionParameter() },
                description: BY_TIME_PERIOD_DESCRIPTION);

            this.allowedOperands[$"turnover(candleCount: number =, candlePeriod: string, session: string =): number"] = CreateDefaultOperand(PRICE_OPERANDS_GROUP, "turnover(candleCount: number =, candlePeriod: string, session: string =): number", "Historical Turnover",
                new[] { CreateCandleCountParameter(), CreateCandlePeriodParameter(), CreateSessionParameter() },
                description: BY_CANDLE_COUNT_DESCRIPTION);

            this.allowedOperands[$"turnover(timePeriod: string, candlePeriod: string, session: string =): number"] = CreateDefaultOperand(PRICE_OPERANDS_GROUP, "turnover(timePeriod: string, candlePeriod: string, session: string =): number", "Historical Turnover",
                new[] { CreateTimePeriodParameter(), CreateCandlePeriodParameter(false), CreateSessionParameter() },
                description: BY_TIME_PERIOD_DESCRIPTION);

            this.allowedOperands[$"turnoverAvg(candleCount: number =, candlePeriod: string, session: string =): number"] = CreateDefaultOperand(PRICE_OPERANDS_GROUP, "turnoverAvg(candleCount: number =, candlePeriod: string, session: string =): number", "Average Historical Turnover",
                new[] { CreateCandleCountParameter(), CreateCandlePeriodParameter(), CreateSessionParameter() },
                description: BY_CANDLE_COUNT_DESCRIPTION);

            this.allowedOperands[$"turnoverAvg(timePeriod: string, candlePeriod: string, session: string =): number"] = CreateDefaultOperand(PRICE_OPERANDS_GROUP, "turnoverAvg(timePeriod: string, candlePeriod: string, session: string =): number", "Average Historical Turnover",
                new[] { CreateTimePeriodParameter(), CreateCandlePeriodParameter(false), CreateSessionParameter() },
                description: BY_TIME_PERIOD_DESCRIPTION);

            this.allowedOperands[$"priceRange(candleCount: number =, candlePeriod: string, session: string =): number"] = CreateDefaultOperand(PRICE_OPERANDS_GROUP, "priceRange(candleCount: number =, candlePeriod: string, session: string =): number", "Historical Price Range",
                new[] { CreateCandleCountParameter(), CreateCandlePeriodParameter(), CreateSessionParameter() },
                description: BY_CANDLE_COUNT_DESCRIPTION);

            this.allowedOperands[$"priceRange(timePeriod: string, candlePeriod: string, session: string =): number"] = CreateDefaultOperand(PRICE_OPERANDS_GROUP, "priceRange(timePeriod: string, candlePeriod: string, session: string =): number", "Historical Price Range",
                new[] { CreateTimePeriodParameter(), CreateCandlePeriodParameter(false), CreateSessionParameter() },
                description: BY_TIME_PERIOD_DESCRIPTION);

            this.allowedOperands[$"pivot(candleCount: number =, candlePeriod: string, session: string =): number"] = CreateDefaultOperand(PRICE_OPERANDS_GROUP, "pivot(candleCount: number =, candlePeriod: string, session: string =): number", "Historical Pivot",
                new[] { CreateCandleCountParameter(), CreateCandlePeriodParameter(), CreateSessionParameter() },
                description: BY_CANDLE_COUNT_DESCRIPTION);

            this.allowedOperands[$"pivot(timePeriod: string, candlePeriod: string, session: string =): number"] = CreateDefaultOperand(PRICE_OPERANDS_GROUP, "pivot(timePeriod: string, candlePeriod: string, session: string =): number", "Historical Pivot",
                new[] { CreateTimePeriodParameter(), CreateCandlePeriodParameter(false), CreateSessionParameter() },
                description: BY_TIME_PERIOD_DESCRIPTION);

            this.allowedOperands[$"resistance1(candleCount: number =, candlePeriod: string, session: string =): number"] = CreateDefaultOperand(PRICE_OPERANDS_GROUP, "resistance1(candleCount: number =, candlePeriod: string, session: string =): number", "Historical Resistance 1",
                new[] { CreateCandleCountParameter(), CreateCandlePeriodParameter(), CreateSessionParameter() },
                description: BY_CANDLE_COUNT_DESCRIPTION);

            this.allowedOperands[$"resistance1(timePeriod: string, candlePeriod: string, session: string =): number"] = CreateDefaultOperand(PRICE_OPERANDS_GROUP, "resistance1(timePeriod: string, candlePeriod: string, session: string =): number", "Historical Resistance 1",
                new[] { CreateTimePeriodParameter(), CreateCandlePeriodParameter(false), CreateSessionParameter() },
                description: BY_TIME_PERIOD_DESCRIPTION);

            this.allowedOperands[$"resistance2(candleCount: number =, candlePeriod: string, session: string =): number"] = CreateDefaultOperand(PRICE_OPERANDS_GROUP, "resistance2(candleCount: number =, candlePeriod: string, session: string =): number", "Historical Resistance 2",
                new[] { CreateCandleCountParameter(), CreateCandlePeriodParameter(), CreateSessionParameter() },
                description: BY_CANDLE_COUNT_DESCRIPTION);

            this.allowedOperands[$"resistance2(timePeriod: string, candlePeriod: string, session: string =): number"] = CreateDefaultOperand(PRICE_OPERANDS_GROUP, "resistance2(timePeriod: string, candlePeriod: string, session: string =): number", "Historical Resistance 2",
                new[] { CreateTimePeriodParameter(), CreateCandlePeriodParameter(false), CreateSessionParameter() },
                description: BY_TIME_PERIOD_DESCRIPTION);

            this.allowedOperands[$"support1(candleCount: number =, candlePeriod: string, session: string =): number"] = CreateDefaultOperand(PRICE_OPERANDS_GROUP, "support1(candleCount: number =, candlePeriod: string, session: string =): number", "Historical Support 1",
                new[] { CreateCandleCountParameter(), CreateCandlePeriodParameter(), CreateSessionParameter() },
                description: BY_CANDLE_COUNT_DESCRIPTION);

            this.allowedOperands[$"support1(timePeriod: string, candlePeriod: string, session: string =): number"] = CreateDefaultOperand(PRICE_OPERANDS_GROUP, "support1(timePeriod: string, candlePeriod: string, session: string =): number", "Historical Support 1",
                new[] { CreateTimePeriodParameter(), CreateCandlePeriodParameter(false), CreateSessionParameter() },
                description: BY_TIME_PERIOD_DESCRIPTION);

            this.allowedOperands[$"support2(candleCount: number =, candlePeriod: string, session: string =): number"] = CreateDefaultOperand(PRICE_OPERANDS_GROUP, "support2(candleCount: number =, candlePeriod: string, session: string =): number", "Historical Support 2",
                new[] { CreateCandleCountParameter(), CreateCandlePeriodParameter(), CreateSessionParameter() },
                description: BY_CANDLE_COUNT_DESCRIPTION);

            this.allowedOperands[$"support2(timePeriod: string, candlePeriod: string, session: string =): number"] = CreateDefaultOperand(PRICE_OPERANDS_GROUP, "support2(timePeriod: string, candlePeriod: string, session: string =): number", "Historical Support 2",
                new[] { CreateTimePeriodParameter(), CreateCandlePeriodParameter(false), CreateSessionParameter() },
                description: BY_TIME_PERIOD_DESCRIPTION);

            // Day-level values whose only parameter is the session selector, which defaults to
            // all.
            this.allowedOperands[$"dayOpenPrice(session: string =): number"] = CreateDefaultOperand(PRICE_OPERANDS_GROUP, "dayOpenPrice(session: string =): number", "Day Open Price",
                new[] { CreateSessionParameter() });

            this.allowedOperands[$"dayHighPrice(session: string =): number"] = CreateDefaultOperand(PRICE_OPERANDS_GROUP, "dayHighPrice(session: string =): number", "Day High Price",
                new[] { CreateSessionParameter() });

            this.allowedOperands[$"dayLowPrice(session: string =): number"] = CreateDefaultOperand(PRICE_OPERANDS_GROUP, "dayLowPrice(session: string =): number", "Day Low Price",
                new[] { CreateSessionParameter() });

            // Change and distance values that take a candle period and a session but no count or
            // time window.
            this.allowedOperands[$"changeFromOpen(candlePeriod: string, session: string =): number"] = CreateDefaultOperand(PRICE_OPERANDS_GROUP, "changeFromOpen(candlePeriod: string, session: string =): number", "Change from Open",
                new[] {
                CreateCandlePeriodParameter(),
                CreateSessionParameter()
                });

            this.allowedOperands[$"changeFromOpenRatio(candlePeriod: string, session: string =): number"] = CreateDefaultOperand(PRICE_OPERANDS_GROUP, "changeFromOpenRatio(candlePeriod: string, session: string =): number", "Change from Open Ratio",
                new[] {
                    CreateCandlePeriodParameter(),
                    CreateSessionParameter(),
                });

            this.allowedOperands[$"changeFromHigh(candlePeriod: string, session: string =): number"] = CreateDefaultOperand(PRICE_OPERANDS_GROUP, "changeFromHigh(candlePeriod: string, session: string =): number", "Change from High",
                new[] {
                    CreateCandlePeriodParameter(),
                    CreateSessionParameter(),
                });

            this.allowedOperands[$"changeFromHighRatio(candlePeriod: string, session: string =): number"] = CreateDefaultOperand(PRICE_OPERANDS_GROUP, "changeFromHighRatio(candlePeriod: string, session: string =): number", "Change from High Ratio",
                new[] {
                    CreateCandlePeriodParameter(),
                    CreateSessionParameter(),
                });

            this.allowedOperands[$"changeFromLow(candlePeriod: string, session: string =): number"] = CreateDefaultOperand(PRICE_OPERANDS_GROUP, "changeFromLow(candlePeriod: string, session: string =): number", "Change from Low",
                new[] {
                    CreateCandlePeriodParameter(),
                    CreateSessionParameter(),
                });

            this.allowedOperands[$"changeFromLowRatio(candlePeriod: string, session: string =): number"] = CreateDefaultOperand(PRICE_OPERANDS_GROUP, "changeFromLowRatio(candlePeriod: string, session: string =): number", "Change from Low Ratio",
                new[] {
                    CreateCandlePeriodParameter(),
                    CreateSessionParameter(),
                });

            this.allowedOperands[$"changeFromClose(candlePeriod: string, session: string =): number"] = CreateDefaultOperand(PRICE_OPERANDS_GROUP, "changeFromClose(candlePeriod: string, session: string =): number", "Change from Close",
                new[] {
                    CreateCandlePeriodParameter(),
                    CreateSessionParameter(),
                });

            this.allowedOperands[$"changeFromCloseRatio(candlePeriod: string, session: string =): number"] = CreateDefaultOperand(PRICE_OPERANDS_GROUP, "changeFromCloseRatio(candlePeriod: string, session: string =): number", "Change from Close Ratio",
                new[] {
                    CreateCandlePeriodParameter(),
                    CreateSessionParameter(),
                });

            this.allowedOperands[$"changeFromPrevDay(session: string =): number"] = CreateDefaultOperand(PRICE_OPERANDS_GROUP, "changeFromPrevDay(session: string =): number", "Change from Previous Day",
                new[] { CreateSessionParameter() });

            this.allowedOperands[$"changeFromPrevDayRatio(session: string =): number"] = CreateDefaultOperand(PRICE_OPERANDS_GROUP, "changeFromPrevDayRatio(session: string =): number", "Change from Previous Day Ratio",
                new[] { CreateSessionParameter() });

            this.allowedOperands[$"changeIn5Day(session: string =): number"] = CreateDefaultOperand(PRICE_OPERANDS_GROUP, "changeIn5Day(session: string =): number", "Change in 5 Day",
                new[] { CreateSessionParameter() });

            this.allowedOperands[$"changeIn5DayRatio(session: string =): number"] = CreateDefaultOperand(PRICE_OPERANDS_GROUP, "changeIn5DayRatio(session: string =): number", "Change in 5 Day Ratio",
                new[] { CreateSessionParameter() });

            this.allowedOperands[$"distanceFromVwap(candlePeriod: string, session: string =): number"] = CreateDefaultOperand(PRICE_OPERANDS_GROUP, "distanceFromVwap(candlePeriod: string, session: string =): number", "Distance from VWAP",
                new[] {
                CreateCandlePeriodParameter(),
                CreateSessionParameter()
                });

            this.allowedOperands[$"distanceFromVwapRatio(candlePeriod: string, session: string =): number"] = CreateDefaultOperand(PRICE_OPERANDS_GROUP, "distanceFromVwapRatio(candlePeriod: string, session: string =): number", "Distance from VWAP Ratio",
                new[] { CreateCandlePeriodParameter(), CreateSessionParameter() });

            // Volume group: four parameterless values, then the candle-count and time-period
            // pairs.
            this.allowedOperands[$"dayVolume: number"] = CreateDefaultOperand(VOLUME_OPERANDS_GROUP, "dayVolume: number", "Day Volume");
            this.allowedOperands[$"volumeAvg10Day: number"] = CreateDefaultOperand(VOLUME_OPERANDS_GROUP, "volumeAvg10Day: number", "Average Volume (10 Days)");
            this.allowedOperands[$"volumeAvg10Minutes: number"] = CreateDefaultOperand(VOLUME_OPERANDS_GROUP, "volumeAvg10Minutes: number", "Average Volume (10 Minutes)");
            this.allowedOperands[$"volumePostMarket: number"] = CreateDefaultOperand(VOLUME_OPERANDS_GROUP, "volumePostMarket: number", "Volume of Post-Market Session");

            this.allowedOperands[$"volume(candleCount: number =, candlePeriod: string, session: string =): number"] = CreateDefaultOperand(VOLUME_OPERANDS_GROUP, "volume(candleCount: number =, candlePeriod: string, session: string =): number", "Historical Volume",
                new[] { CreateCandleCountParameter(), CreateCandlePeriodParameter(), CreateSessionParameter() },
                description: BY_CANDLE_COUNT_DESCRIPTION);

            this.allowedOperands[$"volume(timePeriod: string, candlePeriod: string, session: string =): number"] = CreateDefaultOperand(VOLUME_OPERANDS_GROUP, "volume(timePeriod: string, candlePeriod: string, session: string =): number", "Historical Volume",
                new[] { CreateTimePeriodParameter(), CreateCandlePeriodParameter(false), CreateSessionParameter() },
                description: BY_TIME_PERIOD_DESCRIPTION);

            this.allowedOperands[$"volumeAvg(candleCount: number =, candlePeriod: string, session: string =): number"] = CreateDefaultOperand(VOLUME_OPERANDS_GROUP, "volumeAvg(candleCount: number =, candlePeriod: string, session: string =): number", "Average historical Volume",
                new[] { CreateCandleCountParameter(), CreateCandlePeriodParameter(), CreateSessionParameter() },
                description: BY_CANDLE_COUNT_DESCRIPTION);

            this.allowedOperands[$"volumeAvg(timePeriod: string, candlePeriod: string, session: string =): number"] = CreateDefaultOperand(VOLUME_OPERANDS_GROUP, "volumeAvg(timePeriod: string, candlePeriod: string, session: string =): number", "Average historical Volume",
                new[] { CreateTimePeriodParameter(), CreateCandlePeriodParameter(false), CreateSessionParameter() },
                description: BY_TIME_PERIOD_DESCRIPTION);

            // Volatility group. In the candle-count form of statVol, no equals sign follows
            // candleCount, unlike in the price and volume pairs; the key keeps that exact text.
            this.allowedOperands[$"statVol(candleCount: number, candlePeriod: string, session: string =): number"] = CreateDefaultOperand(VOLATILITY_OPERANDS_GROUP, "statVol(candleCount: number, candlePeriod: string, session: string =): number", "Statistical Volatility",
                new[] { CreateCandleCountParameter(), CreateCandlePeriodParameter(), CreateSessionParameter() },
                description: BY_CANDLE_COUNT_DESCRIPTION);

            this.allowedOperands[$"statVol(timePeriod: string, candlePeriod: string, session: string =): number"] = CreateDefaultOperand(VOLATILITY_OPERANDS_GROUP, "statVol(timePeriod: string, candlePeriod: string, session: string =): number", "Statistical Volatility",
                new[] { CreateTimePeriodParameter(), CreateCandlePeriodParameter(false), CreateSessionParameter() },
                description: BY_TIME_PERIOD_DESCRIPTION);

            this.allowedOperands[$"statVol10Day: number"] = CreateDefaultOperand(VOLATILITY_OPERANDS_GROUP, "statVol10Day: number", "Statistical Volatility (10 Days)");
            this.allowedOperands[$"statVol10Day: number"] = CreateDefaultOperand(VOLATILITY_OPERANDS_GROUP, "statVol10Day: number", "Statistical Volatility (10 Days)");
            // Fixed-window volatility values with no parameters, one entry per window.
            this.allowedOperands[$"statVol1Month: number"] = CreateDefaultOperand(VOLATILITY_OPERANDS_GROUP, "statVol1Month: number", "Statistical Volatility (1 Month)");
            this.allowedOperands[$"statVol2Month: number"] = CreateDefaultOperand(VOLATILITY_OPERANDS_GROUP, "statVol2Month: number", "Statistical Volatility (2 Month)");
            this.allowedOperands[$"statVol3Month: number"] = CreateDefaultOperand(VOLATILITY_OPERANDS_GROUP, "statVol3Month: number", "Statistical Volatility (3 Month)");
            this.allowedOperands[$"statVol4Month: number"] = CreateDefaultOperand(VOLATILITY_OPERANDS_GROUP, "statVol4Month: number", "Statistical Volatility (4 Month)");
            this.allowedOperands[$"statVol6Month: number"] = CreateDefaultOperand(VOLATILITY_OPERANDS_GROUP, "statVol6Month: number", "Statistical Volatility (6 Month)");
            this.allowedOperands[$"statVol9Month: number"] = CreateDefaultOperand(VOLATILITY_OPERANDS_GROUP, "statVol9Month: number", "Statistical Volatility (9 Month)");
            this.allowedOperands[$"statVol1Year: number"] = CreateDefaultOperand(VOLATILITY_OPERANDS_GROUP, "statVol1Year: number", "Statistical Volatility (1 Year)");
            this.allowedOperands[$"statVol2Year: number"] = CreateDefaultOperand(VOLATILITY_OPERANDS_GROUP, "statVol2Year: number", "Statistical Volatility (2 Year)");

            // Position-in-range values for the same windows, also without parameters.
            this.allowedOperands[$"statVol10DayPosInRange: number"] = CreateDefaultOperand(VOLATILITY_OPERANDS_GROUP, "statVol10DayPosInRange: number", "Statistical Volatility Position in Range (10 Days)");
            this.allowedOperands[$"statVol1MonthPosInRange: number"] = CreateDefaultOperand(VOLATILITY_OPERANDS_GROUP, "statVol1MonthPosInRange: number", "Statistical Volatility Position in Range (1 Month)");
            this.allowedOperands[$"statVol2MonthPosInRange: number"] = CreateDefaultOperand(VOLATILITY_OPERANDS_GROUP, "statVol2MonthPosInRange: number", "Statistical Volatility Position in Range (2 Month)");
            this.allowedOperands[$"statVol3MonthPosInRange: number"] = CreateDefaultOperand(VOLATILITY_OPERANDS_GROUP, "statVol3MonthPosInRange: number", "Statistical Volatility Position in Range (3 Month)");
            this.allowedOperands[$"statVol4MonthPosInRange: number"] = CreateDefaultOperand(VOLATILITY_OPERANDS_GROUP, "statVol4MonthPosInRange: number", "Statistical Volatility Position in Range (4 Months)");
            this.allowedOperands[$"statVol6MonthPosInRange: number"] = CreateDefaultOperand(VOLATILITY_OPERANDS_GROUP, "statVol6MonthPosInRange: number", "Statistical Volatility Position in Range (6 Months)");
            this.allowedOperands[$"statVol9MonthPosInRange: number"] = CreateDefaultOperand(VOLATILITY_OPERANDS_GROUP, "statVol9MonthPosInRange: number", "Statistical Volatility Position in Range (9 Months)");
            this.allowedOperands[$"statVol1YearPosInRange: number"] = CreateDefaultOperand(VOLATILITY_OPERANDS_GROUP, "statVol1YearPosInRange: number", "Statistical Volatility Position in Range (1 Year)");
            this.allowedOperands[$"statVol2YearPosInRange: number"] = CreateDefaultOperand(VOLATILITY_OPERANDS_GROUP, "statVol2YearPosInRange: number", "Statistical Volatility Position in Range (2 Year)");

            // Fundamental group. All entries here are parameterless Double values except the three
            // string selectors further down.
            this.allowedOperands[$"fundamental.beta: number"] = CreateDefaultOperand(FUNDAMENTAL_OPERANDS_GROUP, "fundamental.beta: number", "Beta");
            this.allowedOperands[$"fundamental.cash: number"] = CreateDefaultOperand(FUNDAMENTAL_OPERANDS_GROUP, "fundamental.cash: number", "Cash");
            this.allowedOperands[$"fundamental.currentDebt: number"] = CreateDefaultOperand(FUNDAMENTAL_OPERANDS_GROUP, "fundamental.currentDebt: number", "Current Debt");
            this.allowedOperands[$"fundamental.currentAssets: number"] = CreateDefaultOperand(FUNDAMENTAL_OPERANDS_GROUP, "fundamental.currentAssets: number", "Current Assets");
            this.allowedOperands[$"fundamental.cashDebtRatio: number"] = CreateDefaultOperand(FUNDAMENTAL_OPERANDS_GROUP, "fundamental.cashDebtRatio: number", "Cash to Debt Ratio");
            this.allowedOperands[$"fundamental.netIncome: number"] = CreateDefaultOperand(FUNDAMENTAL_OPERANDS_GROUP, "fundamental.netIncome: number", "Net Income");
            this.allowedOperands[$"fundamental.totalRevenue: number"] = CreateDefaultOperand(FUNDAMENTAL_OPERANDS_GROUP, "fundamental.totalRevenue: number", "Total Revenue");

            this.allowedOperands[$"fundamental.cashDividend: number"] = CreateDefaultOperand(FUNDAMENTAL_OPERANDS_GROUP, "fundamental.cashDividend: number", "Cash Dividend");
            this.allowedOperands[$"fundamental.annualEpsGrowth: number"] = CreateDefaultOperand(FUNDAMENTAL_OPERANDS_GROUP, "fundamental.annualEpsGrowth: number", "Estimated Annual EPS Growth");
            this.allowedOperands[$"fundamental.quarterlyEpsGrowth: number"] = CreateDefaultOperand(FUNDAMENTAL_OPERANDS_GROUP, "fundamental.quarterlyEpsGrowth: number", "Estimated Quarterly EPS Growth");

            this.allowedOperands[$"fundamental.eps: number"] = CreateDefaultOperand(FUNDAMENTAL_OPERANDS_GROUP, "fundamental.eps: number", "Earnings per Share");
            this.allowedOperands[$"fundamental.dilutedEps: number"] = CreateDefaultOperand(FUNDAMENTAL_OPERANDS_GROUP, "fundamental.dilutedEps: number", "Diluted Earnings per Share");
            this.allowedOperands[$"fundamental.earningsTime: number"] = CreateDefaultOperand(FUNDAMENTAL_OPERANDS_GROUP, "fundamental.earningsTime: number", "Earnings Time");
            this.allowedOperands[$"fundamental.quarterlyRevenueGrowth: number"] = CreateDefaultOperand(FUNDAMENTAL_OPERANDS_GROUP, "fundamental.quarterlyRevenueGrowth: number", "Quarterly Revenue Growth");
            this.allowedOperands[$"fundamental.quarterlyEarningsGrowth: number"] = CreateDefaultOperand(FUNDAMENTAL_OPERANDS_GROUP, "fundamental.quarterlyEarningsGrowth: number", "Quarterly Earnings Growth");
            this.allowedOperands[$"fundamental.returnOnAssets: number"] = CreateDefaultOperand(FUNDAMENTAL_OPERANDS_GROUP, "fundamental.returnOnAssets: number", "Return on Assets");
            this.allowedOperands[$"fundamental.returnOnEquity: number"] = CreateDefaultOperand(FUNDAMENTAL_OPERANDS_GROUP, "fundamental.returnOnEquity: number", "Return on Equity");
            this.allowedOperands[$"fundamental.grossMargin: number"] = CreateDefaultOperand(FUNDAMENTAL_OPERANDS_GROUP, "fundamental.grossMargin: number", "Gross Margin");
            this.allowedOperands[$"fundamental.operatingMargin: number"] = CreateDefaultOperand(FUNDAMENTAL_OPERANDS_GROUP, "fundamental.operatingMargin: number", "Operating Margin");
            this.allowedOperands[$"fundamental.netProfitMargin: number"] = CreateDefaultOperand(FUNDAMENTAL_OPERANDS_GROUP, "fundamental.netProfitMargin: number", "Net Profit Margin");

            this.allowedOperands[$"fundamental.sharesOutstanding: number"] = CreateDefaultOperand(FUNDAMENTAL_OPERANDS_GROUP, "fundamental.sharesOutstanding: number", "Shares Outstanding");
            this.allowedOperands[$"fundamental.sharesFloat: number"] = CreateDefaultOperand(FUNDAMENTAL_OPERANDS_GROUP, "fundamental.sharesFloat: number", "Shares Float");
            this.allowedOperands[$"fundamental.insiderOwned: number"] = CreateDefaultOperand(FUNDAMENTAL_OPERANDS_GROUP, "fundamental.insiderOwned: number", "Insider Ownership");
            this.allowedOperands[$"fundamental.institutionOwned: number"] = CreateDefaultOperand(FUNDAMENTAL_OPERANDS_GROUP, "fundamental.institutionOwned: number", "Institutional Ownership");
            this.allowedOperands[$"fundamental.marketCap: number"] = CreateDefaultOperand(FUNDAMENTAL_OPERANDS_GROUP, "fundamental.marketCap: number", "Market Capitalization");
            this.allowedOperands[$"fundamental.enterpriseValue: number"] = CreateDefaultOperand(FUNDAMENTAL_OPERANDS_GROUP, "fundamental.enterpriseValue: number", "Enterprise Value");
            this.allowedOperands[$"fundamental.enterpriseValueMarketCapRatio: number"] = CreateDefaultOperand(FUNDAMENTAL_OPERANDS_GROUP, "fundamental.enterpriseValueMarketCapRatio: number", "Enterprise Value to Market Capitalization Ratio");
            this.allowedOperands[$"fundamental.peRatio: number"] = CreateDefaultOperand(FUNDAMENTAL_OPERANDS_GROUP, "fundamental.peRatio: number", "Price to Earnings Ratio");
            this.allowedOperands[$"fundamental.pegRatio: number"] = CreateDefaultOperand(FUNDAMENTAL_OPERANDS_GROUP, "fundamental.pegRatio: number", "Price to Earnings to Growth Ratio");
            this.allowedOperands[$"fundamental.forwardPeRatio: number"] = CreateDefaultOperand(FUNDAMENTAL_OPERANDS_GROUP, "fundamental.forwardPeRatio: number", "Forward Price to Earnings Ratio");
            this.allowedOperands[$"fundamental.forwardDividendYield: number"] = CreateDefaultOperand(FUNDAMENTAL_OPERANDS_GROUP, "fundamental.forwardDividendYield: number", "Forward Dividend Yield");
            this.allowedOperands[$"fundamental.psRatio: number"] = CreateDefaultOperand(FUNDAMENTAL_OPERANDS_GROUP, "fundamental.psRatio: number", "Price to Sales Ratio");
            this.allowedOperands[$"fundamental.pbRatio: number"] = CreateDefaultOperand(FUNDAMENTAL_OPERANDS_GROUP, "fundamental.pbRatio: number", "Price to Book Value Ratio");
            this.allowedOperands[$"fundamental.pcfRatio: number"] = CreateDefaultOperand(FUNDAMENTAL_OPERANDS_GROUP, "fundamental.pcfRatio: number", "Proce to Cash-Flow Ratio");
            this.allowedOperands[$"fundamental.payoutRatio: number"] = CreateDefaultOperand(FUNDAMENTAL_OPERANDS_GROUP, "fundamental.payoutRatio: number", "Payout Ratio");
            this.allowedOperands[$"fundamental.initialPublicOfferingDayId: number"] = CreateDefaultOperand(FUNDAMENTAL_OPERANDS_GROUP, "fundamental.initialPublicOfferingDayId: number", "Initial Public Offering Date");

            // A string-valued fundamental, exposed as a Filter with a fixed selector. The chosen
            // value, pre-market, post-market or trading, goes through the single-parameter
            // equality branch of SendFilterRequestAsync.
            this.allowedOperands[$"fundamental.earningsAnnouncementTimeOfDay: string"] = CreateDefaultOperand(FUNDAMENTAL_OPERANDS_GROUP, "fundamental.earningsAnnouncementTimeOfDay: string", "Earnings Announcement Time of Day",
                new[] {
                    new QScreenerSelectorParameter
                    {
                        Group = "main",
                        Name = "Value",
                        Text = "Earnings Announcement Time of Day",
                        Type = QScreenerParameterType.Selector,
                        Variants = new[] {
                            new QScreenerSelectorItem
                            {
                                DisplayValue = "Pre market",
                                Value = "pre-market"
                            },

                            new QScreenerSelectorItem
                            {
                                DisplayValue = "Post market",
                                Value = "post-market"
                            },

                            new QScreenerSelectorItem
                            {
                                DisplayValue = "Trading",
                                Value = "trading"
                            },
                        },
                        DefaultValue = "pre-market",
                    },
                }, QScreenerOperandType.Filter, QScreenerOperandValueType.String);

            // Industry selector. Its variants are generated from the industry code table, so
            // adding a code there adds both a choice here and a translation in FormatOutputValue.
            this.allowedOperands[$"fundamental.morningstarIndustryCode: string"] = CreateDefaultOperand(FUNDAMENTAL_OPERANDS_GROUP, "fundamental.morningstarIndustryCode: string", MORNINGSTAR_INDUSTRY_CODE_OPERAND_NAME,
                new[] {
                    new QScreenerSelectorParameter
                    {
                        Name = "Value",
                        DefaultValue = this.defaultIndustry,
                        Group = "main",
                        Text = MORNINGSTAR_INDUSTRY_CODE_OPERAND_NAME,
                        Type = QScreenerParameterType.Selector,
                        Variants = this.morningstarIndustryCodes.Select(p=> new QScreenerSelectorItem { Value=p.Key,DisplayValue = p.Value }).ToArray(),
                    }
                }, QScreenerOperandType.Filter, QScreenerOperandValueType.String);

            // Sector selector, built the same way from the sector code table, with the sector
            // default.
            this.allowedOperands[$"fundamental.morningstarSectorCode: string"] = CreateDefaultOperand(FUNDAMENTAL_OPERANDS_GROUP, "fundamental.morningstarSectorCode: string", MORNINGSTAR_SECTOR_CODE_OPERAND_NAME,
                new[] {
                    new QScreenerSelectorParameter
                    {
                        Name = "Value",
                        DefaultValue = this.defaultSectorCode,
                        Group = "main",
                        Text = MORNINGSTAR_SECTOR_CODE_OPERAND_NAME,
                        Type = QScreenerParameterType.Selector,
                        Variants = this.morningstarSectorCodes.Select(p=> new QScreenerSelectorItem { Value=p.Key,DisplayValue = p.Value }).ToArray(),
                    }
                }, QScreenerOperandType.Filter, QScreenerOperandValueType.String);

            // Technical indicator group: range positions, distances, pivots and gaps first, some
            // with parameters but no Description, then the Bollinger, regression and directional
            // pairs.
            this.allowedOperands[$"pricePosInRange(candleCount: number, candlePeriod: string, session: string =): number"] = CreateDefaultOperand(TECHNICAL_INDICATOR_OPERANDS_GROUP, "pricePosInRange(candleCount: number, candlePeriod: string, session: string =): number", "Price Position in Range",
                new[] { CreateCandleCountParameter(), CreateCandlePeriodParameter(), CreateSessionParameter() });

            this.allowedOperands[$"pricePosInPrevDayRange(session: string =): number"] = CreateDefaultOperand(TECHNICAL_INDICATOR_OPERANDS_GROUP, "pricePosInPrevDayRange(session: string =): number", "Price Position in Prev Day Range",
                new[] { CreateSessionParameter() });

            this.allowedOperands[$"pricePosIn5DayRange(session: string =): number"] = CreateDefaultOperand(TECHNICAL_INDICATOR_OPERANDS_GROUP, "pricePosIn5DayRange(session: string =): number", "Price Position in 5 Days Range", new[] { CreateSessionParameter() });

            this.allowedOperands[$"pricePosInMaxRange(candlePeriod: string, session: string =): number"] = CreateDefaultOperand(TECHNICAL_INDICATOR_OPERANDS_GROUP, "pricePosInMaxRange(candlePeriod: string, session: string =): number", "Price Position in Max Range",
                new[] { CreateCandlePeriodParameter(), CreateSessionParameter() });

            this.allowedOperands[$"distanceFrom200DaySma(session: string =): number"] = CreateDefaultOperand(TECHNICAL_INDICATOR_OPERANDS_GROUP, "distanceFrom200DaySma(session: string =): number", "Distance from 200-Day SMA",
                new[] { CreateSessionParameter() });

            this.allowedOperands[$"distanceFrom200DaySmaRatio(session: string =): number"] = CreateDefaultOperand(TECHNICAL_INDICATOR_OPERANDS_GROUP, "distanceFrom200DaySmaRatio(session: string =): number", "Distance from 200-Day SMA Ratio",
                new[] { CreateSessionParameter() });

            this.allowedOperands[$"distanceFromPivot(candlePeriod: string, session: string =): number"] = CreateDefaultOperand(TECHNICAL_INDICATOR_OPERANDS_GROUP, "distanceFromPivot(candlePeriod: string, session: string =): number", "Distance from Pivot",
                new[] { CreateCandlePeriodParameter(), CreateSessionParameter() });

            this.allowedOperands[$"distanceFromPivotR1(candlePeriod: string, session: string =): number"] = CreateDefaultOperand(TECHNICAL_INDICATOR_OPERANDS_GROUP, "distanceFromPivotR1(candlePeriod: string, session: string =): number", "Distance from Pivot R1",
                new[] { CreateCandlePeriodParameter(), CreateSessionParameter() });

            this.allowedOperands[$"distanceFromPivotR2(candlePeriod: string, session: string =): number"] = CreateDefaultOperand(TECHNICAL_INDICATOR_OPERANDS_GROUP, "distanceFromPivotR2(candlePeriod: string, session: string =): number", "Distance from Pivot R2",
                new[] { CreateCandlePeriodParameter(), CreateSessionParameter() });

            this.allowedOperands[$"distanceFromPivotS1(candlePeriod: string, session: string =): number"] = CreateDefaultOperand(TECHNICAL_INDICATOR_OPERANDS_GROUP, "distanceFromPivotS1(candlePeriod: string, session: string =): number", "Distance from Pivot S1",
                new[] { CreateCandlePeriodParameter(), CreateSessionParameter() });

            this.allowedOperands[$"distanceFromPivotS2(candlePeriod: string, session: string =): number"] = CreateDefaultOperand(TECHNICAL_INDICATOR_OPERANDS_GROUP, "distanceFromPivotS2(candlePeriod: string, session: string =): number", "Distance from Pivot S2",
                new[] { CreateCandlePeriodParameter(), CreateSessionParameter() });

            this.allowedOperands[$"gap(candlePeriod: string, session: string =): number"] = CreateDefaultOperand(TECHNICAL_INDICATOR_OPERANDS_GROUP, "gap(candlePeriod: string, session: string =): number", "Gap",
                new[] { CreateCandlePeriodParameter(), CreateSessionParameter() });

            this.allowedOperands[$"gapRatio(candlePeriod: string, session: string =): number"] = CreateDefaultOperand(TECHNICAL_INDICATOR_OPERANDS_GROUP, "gapRatio(candlePeriod: string, session: string =): number", "Gap Ratio",
                new[] { CreateCandlePeriodParameter(), CreateSessionParameter() });

            // From here on, indicators come in candle-count and time-period pairs with their
            // Descriptions.
            this.allowedOperands[$"pricePosInBollinger(candleCount: number, candlePeriod: string, session: string =): number"] = CreateDefaultOperand(TECHNICAL_INDICATOR_OPERANDS_GROUP, "pricePosInBollinger(candleCount: number, candlePeriod: string, session: string =): number", "Price Position in Bollinger Bands",
                new[] { CreateCandleCountParameter(), CreateCandlePeriodParameter(), CreateSessionParameter() },
                description: BY_CANDLE_COUNT_DESCRIPTION);

            this.allowedOperands[$"pricePosInBollinger(timePeriod: string, candlePeriod: string, session: string =): number"] = CreateDefaultOperand(TECHNICAL_INDICATOR_OPERANDS_GROUP, "pricePosInBollinger(timePeriod: string, candlePeriod: string, session: string =): number", "Price Position in Bollinger Bands",
                new[] { CreateTimePeriodParameter(), CreateCandlePeriodParameter(false), CreateSessionParameter() },
                description: BY_TIME_PERIOD_DESCRIPTION);

            this.allowedOperands[$"bollingerBandUp(candleCount: number, candlePeriod: string, session: string =): number"] = CreateDefaultOperand(TECHNICAL_INDICATOR_OPERANDS_GROUP, "bollingerBandUp(candleCount: number, candlePeriod: string, session: string =): number", "Upper Bollinger Band",
                new[] { CreateCandleCountParameter(), CreateCandlePeriodParameter(), CreateSessionParameter() },
                description: BY_CANDLE_COUNT_DESCRIPTION);

            this.allowedOperands[$"bollingerBandUp(timePeriod: string, candlePeriod: string, session: string =): number"] = CreateDefaultOperand(TECHNICAL_INDICATOR_OPERANDS_GROUP, "bollingerBandUp(timePeriod: string, candlePeriod: string, session: string =): number", "Upper Bollinger Band",
                new[] { CreateTimePeriodParameter(), CreateCandlePeriodParameter(false), CreateSessionParameter() },
                description: BY_TIME_PERIOD_DESCRIPTION);

            this.allowedOperands[$"bollingerBandDown(candleCount: number, candlePeriod: string, session: string =): number"] = CreateDefaultOperand(TECHNICAL_INDICATOR_OPERANDS_GROUP, "bollingerBandDown(candleCount: number, candlePeriod: string, session: string =): number", "Lower Bollinger Band",
                new[] { CreateCandleCountParameter(), CreateCandlePeriodParameter(), CreateSessionParameter() },
                description: BY_CANDLE_COUNT_DESCRIPTION);

            this.allowedOperands[$"bollingerBandDown(timePeriod: string, candlePeriod: string, session: string =): number"] = CreateDefaultOperand(TECHNICAL_INDICATOR_OPERANDS_GROUP, "bollingerBandDown(timePeriod: string, candlePeriod: string, session: string =): number", "Lower Bollinger Band",
                new[] { CreateTimePeriodParameter(), CreateCandlePeriodParameter(false), CreateSessionParameter() },
                description: BY_TIME_PERIOD_DESCRIPTION);

            this.allowedOperands[$"distanceFromLinRegPrediction(candleCount: number, candlePeriod: string, session: string =): number"] = CreateDefaultOperand(TECHNICAL_INDICATOR_OPERANDS_GROUP, "distanceFromLinRegPrediction(candleCount: number, candlePeriod: string, session: string =): number", "Distance from Linear-Regression Prediction",
                new[] { CreateCandleCountParameter(), CreateCandlePeriodParameter(), CreateSessionParameter() },
                description: BY_CANDLE_COUNT_DESCRIPTION);

            this.allowedOperands[$"distanceFromLinRegPrediction(timePeriod: string, candlePeriod: string, session: string =): number"] = CreateDefaultOperand(TECHNICAL_INDICATOR_OPERANDS_GROUP, "distanceFromLinRegPrediction(timePeriod: string, candlePeriod: string, session: string =): number", "Distance from Linear-Regression Prediction",
                new[] { CreateTimePeriodParameter(), CreateCandlePeriodParameter(false), CreateSessionParameter() },
                description: BY_TIME_PERIOD_DESCRIPTION);

            this.allowedOperands[$"linearRegressionBeta(candleCount: number, candlePeriod: string, session: string =): number"] = CreateDefaultOperand(TECHNICAL_INDICATOR_OPERANDS_GROUP, "linearRegressionBeta(candleCount: number, candlePeriod: string, session: string =): number", "Linear Regression Beta",
                new[] { CreateCandleCountParameter(), CreateCandlePeriodParameter(), CreateSessionParameter() },
                description: BY_CANDLE_COUNT_DESCRIPTION);

            this.allowedOperands[$"linearRegressionBeta(timePeriod: string, candlePeriod: string, session: string =): number"] = CreateDefaultOperand(TECHNICAL_INDICATOR_OPERANDS_GROUP, "linearRegressionBeta(timePeriod: string, candlePeriod: string, session: string =): number", "Linear Regression Beta",
                new[] { CreateTimePeriodParameter(), CreateCandlePeriodParameter(false), CreateSessionParameter() },
                description: BY_TIME_PERIOD_DESCRIPTION);

            this.allowedOperands[$"linearRegressionAlpha(candleCount: number, candlePeriod: string, session: string =): number"] = CreateDefaultOperand(TECHNICAL_INDICATOR_OPERANDS_GROUP, "linearRegressionAlpha(candleCount: number, candlePeriod: string, session: string =): number", "Linear Regression Alpha",
                new[] { CreateCandleCountParameter(), CreateCandlePeriodParameter(), CreateSessionParameter() },
                description: BY_CANDLE_COUNT_DESCRIPTION);

            this.allowedOperands[$"linearRegressionAlpha(timePeriod: string, candlePeriod: string, session: string =): number"] = CreateDefaultOperand(TECHNICAL_INDICATOR_OPERANDS_GROUP, "linearRegressionAlpha(timePeriod: string, candlePeriod: string, session: string =): number", "Linear Regression Alpha",
                new[] { CreateTimePeriodParameter(), CreateCandlePeriodParameter(false), CreateSessionParameter() },
                description: BY_TIME_PERIOD_DESCRIPTION);

            this.allowedOperands[$"rsi(candleCount: number, candlePeriod: string, session: string =): number"] = CreateDefaultOperand(TECHNICAL_INDICATOR_OPERANDS_GROUP, "rsi(candleCount: number, candlePeriod: string, session: string =): number", "Relative Strength Index",
                new[] { CreateCandleCountParameter(), CreateCandlePeriodParameter(), CreateSessionParameter() },
                description: BY_CANDLE_COUNT_DESCRIPTION);

            this.allowedOperands[$"rsi(timePeriod: string, candlePeriod: string, session: string =): number"] = CreateDefaultOperand(TECHNICAL_INDICATOR_OPERANDS_GROUP, "rsi(timePeriod: string, candlePeriod: string, session: string =): number", "Relative Strength Index",
                new[] { CreateTimePeriodParameter(), CreateCandlePeriodParameter(false), CreateSessionParameter() },
                description: BY_TIME_PERIOD_DESCRIPTION);

            this.allowedOperands[$"atr(candleCount: number, candlePeriod: string, session: string =): number"] = CreateDefaultOperand(TECHNICAL_INDICATOR_OPERANDS_GROUP, "atr(candleCount: number, candlePeriod: string, session: string =): number", "Average True Range",
                new[] { CreateCandleCountParameter(), CreateCandlePeriodParameter(), CreateSessionParameter() },
                description: BY_CANDLE_COUNT_DESCRIPTION);

            this.allowedOperands[$"atr(timePeriod: string, candlePeriod: string, session: string =): number"] = CreateDefaultOperand(TECHNICAL_INDICATOR_OPERANDS_GROUP, "atr(timePeriod: string, candlePeriod: string, session: string =): number", "Average True Range",
                new[] { CreateTimePeriodParameter(), CreateCandlePeriodParameter(false), CreateSessionParameter() },
                description: BY_TIME_PERIOD_DESCRIPTION);

            this.allowedOperands[$"adx(candleCount: number, candlePeriod: string, session: string =): number"] = CreateDefaultOperand(TECHNICAL_INDICATOR_OPERANDS_GROUP, "adx(candleCount: number, candlePeriod: string, session: string =): number", "Average Directional Index",
                new[] { CreateCandleCountParameter(), CreateCandlePeriodParameter(), CreateSessionParameter() },
                description: BY_CANDLE_COUNT_DESCRIPTION);

            this.allowedOperands[$"adx(timePeriod: string, candlePeriod: string, session: string =): number"] = CreateDefaultOperand(TECHNICAL_INDICATOR_OPERANDS_GROUP, "adx(timePeriod: string, candlePeriod: string, session: string =): number", "Average Directional Index",
                new[] { CreateTimePeriodParameter(), CreateCandlePeriodParameter(false), CreateSessionParameter() },
                description: BY_TIME_PERIOD_DESCRIPTION);

            this.allowedOperands[$"plusDi(candleCount: number, candlePeriod: string, session: string =): number"] = CreateDefaultOperand(TECHNICAL_INDICATOR_OPERANDS_GROUP, "plusDi(candleCount: number, candlePeriod: string, session: string =): number", "Positive Directional Indicator",
                new[] { CreateCandleCountParameter(), CreateCandlePeriodParameter(), CreateSessionParameter() },
                description: BY_CANDLE_COUNT_DESCRIPTION);

            this.allowedOperands[$"plusDi(timePeriod: string, candlePeriod: string, session: string =): number"] = CreateDefaultOperand(TECHNICAL_INDICATOR_OPERANDS_GROUP, "plusDi(timePeriod: string, candlePeriod: string, session: string =): number", "Positive Directional Indicator",
                new[] { CreateTimePeriodParameter(), CreateCandlePeriodParameter(false), CreateSessionParameter() },
                description: BY_TIME_PERIOD_DESCRIPTION);

            this.allowedOperands[$"minusDi(candleCount: number, candlePeriod: string, session: string =): number"] = CreateDefaultOperand(TECHNICAL_INDICATOR_OPERANDS_GROUP, "minusDi(candleCount: number, candlePeriod: string, session: string =): number", "Negative Directional Indicator",
                new[] { CreateCandleCountParameter(), CreateCandlePeriodParameter(), CreateSessionParameter() },
                description: BY_CANDLE_COUNT_DESCRIPTION);

            this.allowedOperands[$"minusDi(timePeriod: string, candlePeriod: string, session: string =): number"] = CreateDefaultOperand(TECHNICAL_INDICATOR_OPERANDS_GROUP, "minusDi(timePeriod: string, candlePeriod: string, session: string =): number", "Negative Directional Indicator",
                new[] { CreateTimePeriodParameter(), CreateCandlePeriodParameter(false), CreateSessionParameter() },
                description: BY_TIME_PERIOD_DESCRIPTION);

            this.allowedOperands[$"avgPlusDm(candleCount: number, candlePeriod: string, session: string =): number"] = CreateDefaultOperand(TECHNICAL_INDICATOR_OPERANDS_GROUP, "avgPlusDm(candleCount: number, candlePeriod: string, session: string =): number", "Average Positive Directional Move",
                new[] { CreateCandleCountParameter(), CreateCandlePeriodParameter(), CreateSessionParameter() },
                description: BY_CANDLE_COUNT_DESCRIPTION);

            this.allowedOperands[$"avgPlusDm(timePeriod: string, candlePeriod: string, session: string =): number"] = CreateDefaultOperand(TECHNICAL_INDICATOR_OPERANDS_GROUP, "avgPlusDm(timePeriod: string, candlePeriod: string, session: string =): number", "Average Positive Directional Move",
                new[] { CreateTimePeriodParameter(), CreateCandlePeriodParameter(false), CreateSessionParameter() },
                description: BY_TIME_PERIOD_DESCRIPTION);

            this.allowedOperands[$"avgMinusDm(candleCount: number, candlePeriod: string, session: string =): number"] = CreateDefaultOperand(TECHNICAL_INDICATOR_OPERANDS_GROUP, "avgMinusDm(candleCount: number, candlePeriod: string, session: string =): number", "Average Negative Directional Move",
                new[] { CreateCandleCountParameter(), CreateCandlePeriodParameter(), CreateSessionParameter() },
                description: BY_CANDLE_COUNT_DESCRIPTION);

            this.allowedOperands[$"avgMinusDm(timePeriod: string, candlePeriod: string, session: string =): number"] = CreateDefaultOperand(TECHNICAL_INDICATOR_OPERANDS_GROUP, "avgMinusDm(timePeriod: string, candlePeriod: string, session: string =): number", "Average Negative Directional Move",
                new[] { CreateTimePeriodParameter(), CreateCandlePeriodParameter(false), CreateSessionParameter() },
                description: BY_TIME_PERIOD_DESCRIPTION);

            // Listing-place selector. Its variants come from availableExchanges, and each is shown
            // and sent as its own code.
            this.allowedOperands[$"officialPlaceOfListing: string"] = CreateDefaultOperand(DESCRIPTIVE_OPERANDS_GROUP, "officialPlaceOfListing: string", "Official Place of Listing",
                new[] {
                    new QScreenerSelectorParameter
                    {
                        Group = "main",
                        Name = "Value",
                        Text = "Official Place of Listing",
                        Type = QScreenerParameterType.Selector,
                        Variants = this.availableExchanges.Select(ex=> new QScreenerSelectorItem
                        {
                            DisplayValue= ex,
                            Value = ex
                        }).ToArray(),
                        DefaultValue = this.defaultExchange,
                    },
                }, QScreenerOperandType.Filter, QScreenerOperandValueType.String);

            // Currency selector, built from availableAssets in the same way.
            this.allowedOperands[$"currency: string"] = CreateDefaultOperand(DESCRIPTIVE_OPERANDS_GROUP, "currency: string", "Instrument Currency",
                         new[] {
                    new QScreenerSelectorParameter
                    {
                        Group = "main",
                        Name = "Value",
                        Text = "Instrument Currency",
                        Type = QScreenerParameterType.Selector,
                        Variants = this.availableAssets.Select(ex=> new QScreenerSelectorItem
                        {
                            DisplayValue= ex,
                            Value = ex
                        }).ToArray(),
                        DefaultValue = this.defaultAsset,
                    },
                }, QScreenerOperandType.Filter, QScreenerOperandValueType.String);
        }

        #endregion Private methods

        /// <summary>
        /// Turns a raw output string into a display value, and callers get back either a string or
        /// a boxed double. The sector and industry columns are recognised by their titles. In those
        /// columns a known code becomes its name, and an unknown code is returned unchanged.
        /// outValue must be non-null for those two columns, since a dictionary lookup with a null
        /// key throws. For other columns, a value that parses as a number becomes a double, and
        /// anything else stays the original string.
        /// </summary>
        internal object FormatOutputValue(string outName, string outValue)
        {
            if(outName == MORNINGSTAR_SECTOR_CODE_OPERAND_NAME)
            {
                if (this.morningstarSectorCodes.TryGetValue(outValue, out var sectorCode))
                {
                    return sectorCode;
                }
                return outValue;
            }
            if (outName == MORNINGSTAR_INDUSTRY_CODE_OPERAND_NAME)
            {
                if (this.morningstarIndustryCodes.TryGetValue(outValue, out var industryCode))
                {
                    return industryCode;
                }
                return outValue;
            }
            // Parses with NumberStyles.Float and the invariant culture. So a dot is the decimal
            // separator and exponents are accepted, but thousands separators are not.
            if (double.TryParse(outValue, NumberStyles.Float, CultureInfo.InvariantCulture, out var val))
            {
                // A finite value inside decimal range takes a round trip through decimal, which
                // keeps at most 15 significant digits. For example, 0.30000000000000004 comes back
                // as 0.3. Infinity, NaN and magnitudes at or beyond decimal.MaxValue skip that
                // cast, since it would throw for them, and are returned unchanged.
                return double.IsFinite(val) && Math.Abs(val) < (double)decimal.MaxValue ? (double)(decimal)val : val;
            }

            return outValue;
        }

        #region IDisposable

        /// <summary>
        /// Clears the three dictionaries, cancels in-flight requests and disposes the client. The
        /// null-conditionals cover caches that are still null when no config was ever loaded.
        /// Requests cancelled this way show up in the request helpers as exceptions, which are
        /// logged and turned into default results.
        /// </summary>
        public void Dispose()
        {
            this.categoriesCache?.Clear();
            this.loadedOperandsCache?.Clear();
            this.allowedOperands?.Clear();
            if (this.httpClient != null)
            {
                this.httpClient.CancelPendingRequests();
                this.httpClient.Dispose();
            }
        }

        #endregion IDisposable

        #region Static methods

        /// <summary>
        /// Builds the comparison for a custom right operand. Equal and NotEqual both use == and
        /// differ only in IsNot, and the four ordered operators map to their symbols. Any other
        /// operator leaves Predicate null, which SendPostRequest leaves out of the JSON. The
        /// argument is the right operand's Value as text; without a Value, Args stays empty.
        /// RightOperand.Parameters must be non-null.
        /// </summary>
        private static DxFeedScreenerFilterAlternative CreateAlternativeItem(QScreenerExpression expression)
        {
            var filterAlternative = new DxFeedScreenerFilterAlternative()
            {
                Args = new List<string>()
            };

            switch (expression.Operator)
            {
                case QScreenerExpressionCondition.Equal:
                case QScreenerExpressionCondition.NotEqual:
                    filterAlternative.Predicate = "==";
                    filterAlternative.IsNot = expression.Operator == QScreenerExpressionCondition.NotEqual;
                    break;

                case QScreenerExpressionCondition.Less:
                    filterAlternative.Predicate = "<";
                    break;

                case QScreenerExpressionCondition.LessOrEqual:
                    filterAlternative.Predicate = "<=";
                    break;

                case QScreenerExpressionCondition.GreaterOrEqual:
                    filterAlternative.Predicate = ">=";
                    break;

                case QScreenerExpressionCondition.Greater:
                    filterAlternative.Predicate = ">";
                    break;

                default:
                    break;
            }
            if (expression.RightOperand.Parameters.TryGetValue("Value", out var val))
            {
                filterAlternative.Args.Add(val.ToString());
            }

            return filterAlternative;
        }

        /// <summary>
        /// Shared factory for catalog entries. By default it makes a Value operand of type Double
        /// with no parameters and no description. Side is Undefined for every entry.
        /// </summary>
        private static QScreenerOperand CreateDefaultOperand(string group, string name, string title, QScreenerParameter[] parameters = null, QScreenerOperandType operandType = QScreenerOperandType.Value, QScreenerOperandValueType valueType = QScreenerOperandValueType.Double, string description = null) => new()
        {
            Group = group,
            Name = name,
            Title = title,
            OperandType = operandType,
            ValueType = valueType,
            Parameters = parameters,
            Side = QScreenerOperandSide.Undefined,
            Description = description,
        };

        /// <summary>
        /// Session selector with four choices, defaulting to all. Each call builds a new instance,
        /// so catalog entries never share parameter objects.
        /// </summary>
        private static QScreenerParameter CreateSessionParameter() => new QScreenerSelectorParameter
        {
            Group = "main",
            Name = "session",
            Text = "Session",
            DefaultValue = "all",
            Variants = new[] {
                new QScreenerSelectorItem
                {
                    DisplayValue = "Regular",
                    Value = "regular"
                },

                new QScreenerSelectorItem
                {
                    DisplayValue = "Post market",
                    Value = "post-market"
                },

                new QScreenerSelectorItem
                {
                    DisplayValue = "Pre market",
                    Value = "pre-market"
                },

                new QScreenerSelectorItem
                {
                    DisplayValue = "All",
                    Value = "all"
                }
            },
            Type = QScreenerParameterType.Selector
        };

        /// <summary>
        /// Candle period selector with fifteen choices from one minute to one year, defaulting to
        /// 1m. The flag changes only the label. It reads Period by default, and Candle period when
        /// the time-period forms pass false. Here 1m means one minute and 1mo one month.
        /// </summary>
        private static QScreenerParameter CreateCandlePeriodParameter(bool useShortNameStyle = true) => new QScreenerSelectorParameter
        {
            Group = "main",
            Name = "candlePeriod",
            Text = useShortNameStyle ? "Period" : "Candle period",
            DefaultValue = "1m",
            Variants = new[] {
                new QScreenerSelectorItem
                {
                    DisplayValue = "1 min",
                    Value = "1m"
                },

                new QScreenerSelectorItem
                {
                    DisplayValue = "2 min",
                    Value = "2m"
                },

                new QScreenerSelectorItem
                {
                    DisplayValue = "3 min",
                    Value = "3m"
                },

                new QScreenerSelectorItem
                {
                    DisplayValue = "4 min",
                    Value = "4m"
                },

                new QScreenerSelectorItem
                {
                    DisplayValue = "5 min",
                    Value = "5m"
                },

                new QScreenerSelectorItem
                {
                    DisplayValue = "10 min",
                    Value = "10m"
                },

                new QScreenerSelectorItem
                {
                    DisplayValue = "15 min",
                    Value = "15m"
                },

                new QScreenerSelectorItem
                {
                    DisplayValue = "30 min",
                    Value = "30m"
                },

                new QScreenerSelectorItem
                {
                    DisplayValue = "1 hour",
                    Value = "1h"
                },

                new QScreenerSelectorItem
                {
                    DisplayValue = "2 hour",
                    Value = "2h"
                },

                new QScreenerSelectorItem
                {
                    DisplayValue = "4 hour",
                    Value = "4h"
                },

                new QScreenerSelectorItem
                {
                    DisplayValue = "1 day",
                    Value = "1d"
                },

                new QScreenerSelectorItem
                {
                    DisplayValue = "1 week",
                    Value = "1w"
                },

                new QScreenerSelectorItem
                {
                    DisplayValue = "1 month",
                    Value = "1mo"
                },

                new QScreenerSelectorItem
                {
                    DisplayValue = "1 year",
                    Value = "1y"
                }

            },
            Type = QScreenerParameterType.Selector
        };

        /// <summary>
        /// Integer candle count from 1 to 9999 with step 1 and default 1. The bounds are only
        /// declared here; nothing in this class checks them.
        /// </summary>
        private static QScreenerParameter CreateCandleCountParameter() => new QScreenerNumberParameter
        {
            Group = "main",
            Name = "candleCount",
            Text = "Candles",
            Min = 1,
            Max = 9999,
            DecimalPlaces = 0,
            DefaultValue = 1,
            Step = 1,
            Type = QScreenerParameterType.Number
        };

        /// <summary>
        /// Time window selector with four choices, defaulting to 1d. Every call in this class uses
        /// the default flag, so the label is always Time period. Its values reuse the candle period
        /// codes 1d, 1w, 1mo and 1y.
        /// </summary>
        private static QScreenerParameter CreateTimePeriodParameter(bool useShortNameStyle = false) => new QScreenerSelectorParameter
        {
            Group = "main",
            Name = "timePeriod",
            Text = useShortNameStyle ? "Period" : "Time period",
            DefaultValue = "1d",
            Variants = new[] {
                new QScreenerSelectorItem
                {
                    DisplayValue = "1 Day",
                    Value = "1d"
                },

                new QScreenerSelectorItem
                {
                    DisplayValue = "1 Week",
                    Value = "1w"
                },

                new QScreenerSelectorItem
                {
                    DisplayValue = "1 Month",
                    Value = "1mo"
                },

                new QScreenerSelectorItem
                {
                    DisplayValue = "Year to date",
                    Value = "1y"
                }
            },
            Type = QScreenerParameterType.Selector
        };

        #endregion Static methods
    }
}
