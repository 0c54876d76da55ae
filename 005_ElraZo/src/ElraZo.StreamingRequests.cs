  using System;
  using System.Collections.Generic;
  using System.Linq;
  using System.Text.Json;
  using System.Text.Json.Serialization;
  using System.Threading;
  using ElraZo.RestApi;
  using ElraZo.RestApi.Models.Fundamentals;
  using ElraZo.RestApi.Models.MarketData.Calendar;
  using TradingPlatform.BusinessLayer;
  using TradingPlatform.BusinessLayer.Integration;
  using 낤;
#if ELRAZO_OTHER_GENERATION_CLOSURES // 005: closures of another generation's methods that stand nowhere; see the csproj
  namespace ElraZo
  {
      public sealed partial class ElraZo : Vendor
      {
          private sealed partial class Lambdas
          {
              /// <summary>
              /// The cell order defines the report's column order and must match the declared
              /// columns. There are 23 cells, starting with share class id and ending with total
              /// dividend per share.
              /// </summary>
              internal ReportRow CreateEarningReportsRow(EarningReports x)
              {
                  ReportRow v = new ReportRow();
                  v.AddCell((object) x.share_class_id);
                  v.AddCell((object) x.as_of_date);
                  v.AddCell((object) x.currency_id);
                  v.AddCell((object) x.fiscal_year_end);
                  v.AddCell((object) x.period);
                  v.AddCell((object) x.report_type);
                  v.AddCell((object) x.basic_average_shares);
                  v.AddCell((object) x.basic_continuous_operations);
                  v.AddCell((object) x.basic_e_p_s);
                  v.AddCell((object) x.continuing_and_discontinued_basic_e_p_s);
                  v.AddCell((object) x.continuing_and_discontinued_diluted_e_p_s);
                  v.AddCell((object) x.diluted_average_shares);
                  v.AddCell((object) x.diluted_continuous_operations);
                  v.AddCell((object) x.diluted_e_p_s);
                  v.AddCell((object) x.dividend_coverage_ratio);
                  v.AddCell((object) x.dividend_per_share);
                  v.AddCell((object) x.file_date);
                  v.AddCell((object) x.fiscal_year_end_change);
                  v.AddCell((object) x.normalized_basic_e_p_s);
                  v.AddCell((object) x.normalized_diluted_e_p_s);
                  v.AddCell((object) x.period_ending_date);
                  v.AddCell((object) x.reported_normalized_diluted_e_p_s);
                  v.AddCell((object) x.total_dividend_per_share);
                  return v;
              }

              internal Dictionary<string,EarningReports>[] GetEarningReportsTables(             FundamentalReportResults<FinancialInformationTable> x)
              {
                  return x.Tables.EarningReportsAOR;
              }

              /// <summary>
              /// A null table array means the report has no earnings section. It must be filtered
              /// out before flattening, which would throw on null.
              /// </summary>
              internal bool HasEarningReports(        Dictionary<string,EarningReports>[] x)
              {
                  return x != null;
              }

              internal IEnumerable<Dictionary<string,EarningReports>> FlattenEarningReportsTables(       Dictionary<string,EarningReports>[] x)
              {
                  return x;
              }

              /// <summary>
              /// Only dictionary values become rows; the keys are discarded.
              /// </summary>
              internal IEnumerable<EarningReports> GetEarningReports(   Dictionary<string,EarningReports> x)
              {
                  return x.Values;
              }

              /// <summary>
              /// This uses the same 23-column layout as CreateEarningReportsRow. Both must change
              /// together, or rows from the two paths will misalign.
              /// </summary>
              internal ReportRow CreateEarningReportsRowFromTables(EarningReports x)
              {
                  ReportRow v = new ReportRow();
                  v.AddCell((object) x.share_class_id);
                  v.AddCell((object) x.as_of_date);
                  v.AddCell((object) x.currency_id);
                  v.AddCell((object) x.fiscal_year_end);
                  v.AddCell((object) x.period);
                  v.AddCell((object) x.report_type);
                  v.AddCell((object) x.basic_average_shares);
                  v.AddCell((object) x.basic_continuous_operations);
                  v.AddCell((object) x.basic_e_p_s);
                  v.AddCell((object) x.continuing_and_discontinued_basic_e_p_s);
                  v.AddCell((object) x.continuing_and_discontinued_diluted_e_p_s);
                  v.AddCell((object) x.diluted_average_shares);
                  v.AddCell((object) x.diluted_continuous_operations);
                  v.AddCell((object) x.diluted_e_p_s);
                  v.AddCell((object) x.dividend_coverage_ratio);
                  v.AddCell((object) x.dividend_per_share);
                  v.AddCell((object) x.file_date);
                  v.AddCell((object) x.fiscal_year_end_change);
                  v.AddCell((object) x.normalized_basic_e_p_s);
                  v.AddCell((object) x.normalized_diluted_e_p_s);
                  v.AddCell((object) x.period_ending_date);
                  v.AddCell((object) x.reported_normalized_diluted_e_p_s);
                  v.AddCell((object) x.total_dividend_per_share);
                  return v;
              }
          }

          private sealed class TokenClosure
          {
              public ElraZo Owner;

              public CancellationToken Token;

              public TokenClosure()
              {
              }

              /// <summary>
              /// All three runners share the one token captured here, so cancelling it stops each
              /// of them.
              /// </summary>
              internal void RunFirst()
              {
                  Owner.낭(Token);
              }

              internal void RunSecond()
              {
                  Owner.넌(Token);
              }

              internal void RunThird()
              {
                  Owner.냶(Token);
              }
          }

          private sealed class CalendarClosure
          {
              public ElraZo Owner;

              public CancellationToken Token;

              public CalendarClosure()
              {
              }

              /// <summary>
              /// This yields one calendar per month, 1 through 12. The Select is lazy, so each
              /// month's request runs only when enumerated, and enumerating again repeats all
              /// twelve requests.
              /// </summary>
              internal IEnumerable<global::ElraZo.RestApi.Models.MarketData.Calendar.Calendar> GetYearCalendars(    int x)
              {
                  MonthCalendarClosure v = new MonthCalendarClosure();
                  v.Parent = this;
                  v.Year = x;
                  return Enumerable.Range(1, 12).Select<int, global::ElraZo.RestApi.Models.MarketData.Calendar.Calendar>(v.GetMonthCalendar);
              }

              /// <summary>
              /// This builds one SessionsSet per calendar day. A day whose status equals the closed
              /// marker gets an empty session list. Any other day gets premarket, regular and
              /// postmarket sessions, in that order.
              /// </summary>
              internal SessionsSet CreateSessionsSet(       CalendarDay x)
              {
                  // The date string sets the calendar day. Each session time is added to it before
                  // conversion, so daylight saving is resolved for that exact date.
                  DateTime v = DateTime.Parse(x.Date);
                  SessionsSet result = new SessionsSet();
                  result.CertainDates = new DateTime[1] { v };
                  // Times are exchange-local in Owner.exchangeTimeZone and become UTC; only TimeOfDay is kept.
                  // For example, 09:30 at UTC-5 becomes 14:30. The date is dropped, so a UTC time
                  // past midnight wraps: 20:00 at UTC-5 gives 01:00.
                  result.Sessions = x.Status == a.r.낰냬() ? new Session[0] : new Session[3]
                  {
                      new Session(a.r.낰낷(), TimeZoneInfo.ConvertTimeToUtc(v + TimeSpan.Parse(x.Premarket.Start), Owner.exchangeTimeZone).TimeOfDay, TimeZoneInfo.ConvertTimeToUtc(v + TimeSpan.Parse(x.Premarket.End), Owner.exchangeTimeZone).TimeOfDay, SessionType.PreMarket, false), new Session(a.r.낰낰(), TimeZoneInfo.ConvertTimeToUtc(v + TimeSpan.Parse(x.Open.Start), Owner.exchangeTimeZone).TimeOfDay, TimeZoneInfo.ConvertTimeToUtc(v + TimeSpan.Parse(x.Open.End), Owner.exchangeTimeZone).TimeOfDay, SessionType.Default, false), new Session(a.r.낰냂(), TimeZoneInfo.ConvertTimeToUtc(v + TimeSpan.Parse(x.PostMarket.Start), Owner.exchangeTimeZone).TimeOfDay, TimeZoneInfo.ConvertTimeToUtc(v + TimeSpan.Parse(x.PostMarket.End), Owner.exchangeTimeZone).TimeOfDay, SessionType.PostMarket, false)
                  };
                  return result;
              }
          }

          private sealed class MonthCalendarClosure
          {
              public int Year;

              public CalendarClosure Parent;

              public MonthCalendarClosure()
              {
              }

              internal global::ElraZo.RestApi.Models.MarketData.Calendar.Calendar GetMonthCalendar(              int x)
              {
                  // The month is passed before the year, and the shared cancellation token applies
                  // to every monthly request.
                  return 낤냟.낿(Parent.Owner.restClient, x, Year, Parent.Token).Calendar;
              }
          }

          private sealed class SymbolClosure
          {
              public GetSymbolRequestParameters Parameters;

              public SymbolClosure()
              {
              }

              /// <summary>
              /// This keeps only securities whose symbol exactly matches the requested id. The
              /// comparison is ordinal and case-sensitive.
              /// </summary>
              internal bool IsRequestedSymbol(  global::ElraZo.RestApi.Models.MarketData.Symbols.Security x)
              {
                  return x.Symbol == Parameters.SymbolId;
              }

              internal bool IsRequestedLookupSymbol(      global::ElraZo.RestApi.Models.MarketData.Symbols.Security x)
              {
                  return x.Symbol == Parameters.SymbolId;
              }
          }

          private sealed class OptionSeriesClosure
          {
              public GetOptionSeriesRequestParameters Parameters;

              public OptionSeriesClosure()
              {
              }

              /// <summary>
              /// The serie id is the underlier followed by the expiration's default string form.
              /// The same underlier and date always give the same id, but the text depends on the
              /// current culture's date format.
              /// </summary>
              internal MessageOptionSerie CreateOptionSerie(         DateTime x)
              {
                  return new MessageOptionSerie
                  {
                      Id = $"{Parameters.UnderlierId}{x}",
                      UnderlierId = Parameters.UnderlierId,
                      ExchangeId = Parameters.ExchangeId,
                      ExpirationDate = x
                  };
              }
          }

          private sealed class StrikesClosure
          {
              public GetStrikesRequestParameters Parameters;

              public StrikesClosure()
              {
              }

              /// <summary>
              /// This keeps only options whose root symbol equals the requested underlier.
              /// </summary>
              internal bool IsUnderlierOption(  global::ElraZo.RestApi.Models.MarketData.Symbols.Option x)
              {
                  return x.RootSymbol == Parameters.UnderlierId;
              }

              /// <summary>
              /// This maps one option contract to a platform symbol. The serie id comes from the
              /// request, not the contract. An option type other than call or put throws, which
              /// aborts the whole projection.
              /// </summary>
              internal MessageSymbolInfo CreateStrikeSymbolInfo(          global::ElraZo.RestApi.Models.MarketData.Symbols.Option x)
              {
                  MessageSymbolInfo messageSymbolInfo = new MessageSymbolInfo(x.Symbol);
                  messageSymbolInfo.Name = x.Symbol;
                  messageSymbolInfo.Description = x.Description;
                  messageSymbolInfo.SymbolType = SymbolType.Options;
                  messageSymbolInfo.ExchangeId = x.Exchange;
                  messageSymbolInfo.UnderlierId = x.Underlying;
                  messageSymbolInfo.OptionSerieId = Parameters.SerieId;
                  messageSymbolInfo.ExpirationDate = DateTime.Parse(x.ExpirationDate);
                  // The strike is converted to double, so decimal precision beyond a double's
                  // range of exact values is lost.
                  messageSymbolInfo.StrikePrice = (double) x.Strike;
                  string optionType = x.OptionType;
                  if (optionType == a.r.낰낤())
                  {
                      messageSymbolInfo.OptionType = TradingPlatform.BusinessLayer.OptionType.Call;
                  }
                  else if (optionType == a.r.낰냭())
                  {
                      messageSymbolInfo.OptionType = TradingPlatform.BusinessLayer.OptionType.Put;
                  }
                  else
                  {
                      throw new Exception(a.r.낰너());
                  }
                  return messageSymbolInfo;
              }
          }

          private sealed class OpenOrdersClosure
          {
              public string AccountId;

              public OpenOrdersClosure()
              {
              }

              internal MessageOpenOrder CreateOpenOrder(           global::ElraZo.RestApi.Models.Account.Orders.Order x)
              {
                  // This converts the order for the account captured in this closure.
                  return ElraZo.낿(x, AccountId);
              }
          }

          private sealed class TradesHistoryClosure
          {
              public TradesHistoryRequestParameters Parameters;

              public Func<global::ElraZo.RestApi.Models.Account.History.Event,bool> FromFilter;

              public Func<global::ElraZo.RestApi.Models.Account.History.Event,bool> ToFilter;

              public TradesHistoryClosure()
              {
              }

              /// <summary>
              /// The lower bound is inclusive: an event dated exactly at From is kept.
              /// </summary>
              internal bool IsAfterFrom(global::ElraZo.RestApi.Models.Account.History.Event x)
              {
                  return x.Date >= Parameters.From;
              }

              /// <summary>
              /// The upper bound is inclusive: an event dated exactly at To is kept.
              /// </summary>
              internal bool IsBeforeTo(global::ElraZo.RestApi.Models.Account.History.Event x)
              {
                  return x.Date <= Parameters.To;
              }
          }

          private sealed class TradesClosure
          {
              public string TradeAccountId;

              public Func<global::ElraZo.RestApi.Models.Account.History.Event,MessageTrade> TradeFactory;

              public TradesClosure()
              {
              }

              /// <summary>
              /// This builds one platform trade from a history event. The trade id joins symbol,
              /// account, date, price and quantity with a separator. Two fills equal in all five
              /// fields therefore get the same id.
              /// </summary>
              internal MessageTrade CreateTrade(    global::ElraZo.RestApi.Models.Account.History.Event x)
              {
                  MessageTrade messageTrade = new MessageTrade
                  {
                      SymbolId = x.Trade.Symbol,
                      AccountId = TradeAccountId,
                      TradeId = $"{x.Trade.Symbol}{a.r.낰난()}{TradeAccountId}{a.r.낰난()}{x.Date}{a.r.낰난()}{x.Trade.Price}{a.r.낰난()}{x.Trade.Quantity}",
                      DateTime = x.Date,
                      Price = (double) x.Trade.Price,
                      Quantity = (double) x.Trade.Quantity,
                      Side = ((double) x.Trade.Quantity > 0.0 ? Side.Buy : Side.Sell)
                  };
                  PnLItem value = new PnLItem();
                  // The commission becomes the trade fee, denominated in the asset returned by
                  // a.r.내().
                  value.Value = (double) x.Trade.Commission;
                  value.AssetID = a.r.내();
                  messageTrade.Fee = value;
                  return messageTrade;
              }
          }

          private sealed class OrdersHistoryClosure
          {
              public OrdersHistoryRequestParameters Parameters;

              public Func<MessageOpenOrder,bool> FromFilter;

              public Func<MessageOpenOrder,bool> ToFilter;

              public OrdersHistoryClosure()
              {
              }

              /// <summary>
              /// The bound is inclusive and tests the last update time, not the creation time.
              /// </summary>
              internal bool IsAfterFrom(           MessageOpenOrder x)
              {
                  return x.LastUpdateTime >= Parameters.From;
              }

              /// <summary>
              /// The bound is inclusive and tests the last update time.
              /// </summary>
              internal bool IsBeforeTo(        MessageOpenOrder x)
              {
                  return x.LastUpdateTime <= Parameters.To;
              }
          }

          private sealed class OrdersHistoryOrderClosure
          {
              public string AccountId;

              public OrdersHistoryOrderClosure()
              {
              }

              internal MessageOpenOrder CreateOpenOrder(            global::ElraZo.RestApi.Models.Account.Orders.Order x)
              {
                  return ElraZo.낿(x, AccountId);
              }
          }

          private sealed class DividendsClosure
          {
              public FundamentalReportResults<DividendsTables> Report;

              public DividendsClosure()
              {
              }

              /// <summary>
              /// The first two cells repeat the report's type and id on every row, so rows stay
              /// attributable after tables are merged.
              /// </summary>
              internal ReportRow CreateDividendRow(   CashDividends x)
              {
                  ReportRow v = new ReportRow();
                  v.AddCell((object) Report.Type);
                  v.AddCell((object) Report.Id);
                  v.AddCell((object) x.ShareClassId);
                  v.AddCell((object) x.DividendType);
                  v.AddCell((object) x.ExDate);
                  v.AddCell((object) x.CashAmount);
                  v.AddCell((object) x.CurrencyId);
                  v.AddCell((object) x.DeclarationDate);
                  v.AddCell((object) x.Frequency);
                  v.AddCell((object) x.PayDate);
                  v.AddCell((object) x.RecordDate);
                  return v;
              }
          }

          private sealed class CorporateCalendarClosure
          {
              public FundamentalReportResults<CorporateCalendarTables> Report;

              public CorporateCalendarClosure()
              {
              }

              /// <summary>
              /// The first two cells repeat the report's type and id on every row. The remaining
              /// order must match the calendar report columns.
              /// </summary>
              internal ReportRow CreateCorporateCalendarRow(       CorporateCalendar x)
              {
                  ReportRow v = new ReportRow();
                  v.AddCell((object) Report.Type);
                  v.AddCell((object) Report.Id);
                  v.AddCell((object) x.CompanyId);
                  v.AddCell((object) x.BeginDateTime);
                  v.AddCell((object) x.EndFateTime);
                  v.AddCell((object) x.EventType);
                  v.AddCell((object) x.EstimatedDateForNextEvent);
                  v.AddCell((object) x.Event);
                  v.AddCell((object) x.EventFiscalYear);
                  v.AddCell((object) x.EventStatus);
                  v.AddCell((object) x.TimeZone);
                  return v;
              }
          }

          private static class CachedDelegates
          {
              public static Func<SymbolType,string> SymbolTypeToString;
          }
      }
  }
#endif
  namespace ElraZo.WebSocketApi
  {
      /// <summary>
      /// This is the body of an account-events subscription, serialized with the lowercase JSON
      /// names below.
      /// </summary>
      public sealed class WebSocketRequestAccountUpdates : WebSocketRequestBase
      {

          private string[] events;

          private string[] excludeAccounts;

          [JsonPropertyName("events")]
          public string[] Events
          {
              get
              {
                  return this.events;
              }
              set
              {
                  this.events = value;
              }
          }

          [JsonPropertyName("excludeAccounts")]
          public string[] ExcludeAccounts
          {
              get
              {
                  return this.excludeAccounts;
              }
              set
              {
                  this.excludeAccounts = value;
              }
          }
      }
      /// <summary>
      /// The session id is sent as "sessionid" in every streaming request.
      /// </summary>
      public abstract class WebSocketRequestBase
      {

          private string sessionId;

          [JsonPropertyName("sessionid")]
          public string SessionId
          {
              get
              {
                  return this.sessionId;
              }
              set
              {
                  this.sessionId = value;
              }
          }
      }
      /// <summary>
      /// This is the body of a market-data subscription. The symbols and event filter are sent as
      /// arrays, and the three flags as JSON booleans.
      /// </summary>
      public sealed class WebSocketRequestMarketUpdates : WebSocketRequestBase
      {

          private string[] symbols;

          private string[] filter;

          private bool lineBreak;

          private bool validOnly;

          private bool advancedDetails;

          [JsonPropertyName("symbols")]
          public string[] Symbols
          {
              get
              {
                  return this.symbols;
              }
              set
              {
                  this.symbols = value;
              }
          }

          [JsonPropertyName("filter")]
          public string[] Filter
          {
              get
              {
                  return this.filter;
              }
              set
              {
                  this.filter = value;
              }
          }

          [JsonPropertyName("lineBreak")]
          public bool LineBreak
          {
              get
              {
                  return this.lineBreak;
              }
              set
              {
                  this.lineBreak = value;
              }
          }

          [JsonPropertyName("validOnly")]
          public bool ValidOnly
          {
              get
              {
                  return this.validOnly;
              }
              set
              {
                  this.validOnly = value;
              }
          }

          [JsonPropertyName("advancedDetails")]
          public bool AdvancedDetails
          {
              get
              {
                  return this.advancedDetails;
              }
              set
              {
                  this.advancedDetails = value;
              }
          }
      }
  }
  namespace ElraZo.WebSocketApi.Market
  {
      internal sealed class MarketEventJsonConverter : JsonConverter<MessageMarketEventBase>
      {
          /// <summary>
          /// Only the exact base type is matched. Properties typed as a concrete subtype use the
          /// default serializer instead.
          /// </summary>
          public override bool CanConvert(Type objectType)
          {
              return objectType == typeof(MessageMarketEventBase);
          }

          /// <summary>
          /// Utf8JsonReader is a struct, so the local copy below only peeks at the "type"
          /// discriminator. The caller's reader stays at the object start, and the chosen subtype
          /// is deserialized from there, including the type property. The discriminator must be the
          /// first property. A different first property, a non-string value, or a non-object token
          /// throws, and that exception is logged and turned into null. An unrecognised type value
          /// also returns null, so callers must accept null events.
          /// </summary>
          public override MessageMarketEventBase Read(  ref Utf8JsonReader reader, Type type, JsonSerializerOptions options)
          {
              try
              {
                  // This copy advances independently; reads on it never move the caller's reader.
                  Utf8JsonReader utf8JsonReader = reader;
                  if (utf8JsonReader.TokenType != JsonTokenType.StartObject)
                  {
                      throw new JsonException();
                  }
                  utf8JsonReader.Read();
                  if (utf8JsonReader.TokenType != JsonTokenType.PropertyName)
                  {
                      throw new JsonException();
                  }
                  if (utf8JsonReader.GetString() != a.r.냎냝())
                  {
                      throw new JsonException();
                  }
                  utf8JsonReader.Read();
                  if (utf8JsonReader.TokenType != JsonTokenType.String)
                  {
                      throw new JsonException();
                  }
                  string @string = utf8JsonReader.GetString();
                  if (@string == a.r.낒낒())
                  {
                      // Deserializing through the original ref reader consumes the whole object,
                      // which leaves the outer reader positioned after it.
                      return JsonSerializer.Deserialize<MessageMarketEventQuote>(ref reader);
                  }
                  if (@string == a.r.낭냯())
                  {
                      return JsonSerializer.Deserialize<MessageMarketEventTrade>(ref reader);
                  }
                  if (@string == a.r.낒낿())
                  {
                      return JsonSerializer.Deserialize<MessageMarketEventSummary>(ref reader);
                  }
                  if (@string == a.r.낒낭())
                  {
                      return JsonSerializer.Deserialize<MessageMarketEventTimeSale>(ref reader);
                  }
                  if (@string == a.r.냎냜())
                  {
                      return JsonSerializer.Deserialize<MessageMarketEventTradex>(ref reader);
                  }
                  reader.Skip();
                  return null;
              }
              catch (Exception ex)
              {
                  // Every failure is logged at error level and swallowed, so one bad message
                  // yields null instead of breaking the stream.
                  Core.Instance.Loggers.Log(ex, null, LoggingLevel.Error);
                  reader.Skip();
              }
              return null;
          }

          public override void Write(     Utf8JsonWriter writer, MessageMarketEventBase value, JsonSerializerOptions options)
          {
          }
      }
      /// <summary>
      /// The type field selects the concrete event class when the converter reads an event.
      /// </summary>
      public abstract class MessageMarketEventBase
      {

          private string type;

          private string symbol;

          [JsonPropertyName("type")]
          public string Type
          {
              get
              {
                  return this.type;
              }
              set
              {
                  this.type = value;
              }
          }

          [JsonPropertyName("symbol")]
          public string Symbol
          {
              get
              {
                  return this.symbol;
              }
              set
              {
                  this.symbol = value;
              }
          }
      }
  }
