/*
 * Resolves a symbol, loads its history and publishes one price value from it to an RTD cell as a
 * double, once and on a background task. Text arguments for period, price type, look-back, index
 * and history type are parsed into platform types, and each invalid one raises ArgumentException.
 * That message is sent to the cell as text. Period strings such as the interval and look-back are
 * parsed by the shared regex in GetPeriodValue. There is no event subscription, so the value is
 * not refreshed later.
 */
using System;
using System.Threading;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.RTD.Protocol;


namespace EasyRTD.Servers.DataType
{
    /// <summary>
    /// A subscription for an additional data.
    /// </summary>
    sealed class AdditionalDataSubscription : SymbolSubscriptionBase
    {
        /// <summary>
        /// Compiled once and shared by every instance. GetPeriodValue reads the groups named by
        /// Strings.StringPeriodGroupName and Strings.StringPeriodTypeName from its matches.
        /// </summary>
        private static readonly System.Text.RegularExpressions.Regex _regex = new System.Text.RegularExpressions.Regex(Strings.StringRegexPeriod, System.Text.RegularExpressions.RegexOptions.Compiled);

        /// <summary>
        /// Creates a new subscription for an additional data.
        /// </summary>
        /// <param name="topicId">The topic identifier.</param>
        /// <param name="onDataUpdate">The callback invoked when data is updated.</param>
        /// <param name="symbolId">The symbol ID.</param>
        /// <param name="period">The period. If empty - the tick history will be used</param>
        /// <param name="priceType">The price type.</param>
        /// <param name="from">The time offset from now.</param>
        /// <param name="index">The bar or tick index (0 is current moment).</param>
        /// <param name="historyType">The history type override. If you leave it empty - the symbol based default type will be selected.</param>
        /// <param name="connectionName">The name of the symbol connection.</param>
        public AdditionalDataSubscription(int topicId, Action<RtdMessageDataBase> onDataUpdate, string symbolId, string period, string priceType, string from, string index,
            string historyType, string connectionName)
            : base(topicId, onDataUpdate)
        {
            // The work runs on a background task that uses the base class token, so the
            // constructor returns at once and the cell gets its value later through OnDataUpdate.
            this.UpdateAsync(symbolId, period, priceType, from, index, historyType, connectionName, this.cancellationToken);
        }

        private void UpdateAsync(string symbolId, string period, string priceType, string from, string index, string historyType, string connectionName, CancellationToken cancellationToken)
        {
            Task.Factory.StartNew(() =>
            {
                // An ArgumentException carries a message meant for the cell, so it is published as
                // text. Any other exception is only logged, and the cell gets no update.
                try
                {
                    Symbol symbol = GetSymbol(symbolId, connectionName);
                    if (symbol == null)
                    {
                        throw new ArgumentException(Strings.SymbolNotFoundPrefix + symbolId + Strings.SymbolNotFoundSuffix);
                    }

                    var data = new RtdMessageDataUpdate<double>
                    {
                        TopicId = this.TopicId,
                        Data = GetHistories(symbol, period, priceType, from, index, historyType, cancellationToken)
                    };
                    this.OnDataUpdate?.Invoke(data);
                }
                catch (ArgumentException exception)
                {
                    this.OnDataUpdate?.Invoke(
                        new RtdMessageDataUpdate<string>
                        {
                            TopicId = this.TopicId,
                            Data = exception.Message
                        });
                }
                catch (Exception exception)
                {
                    Core.Instance.Loggers.Log(exception);
                }
            }, cancellationToken);
        }

        private static double GetHistories(Symbol symbol, string period, string priceType, string from, string index, string historyType, CancellationToken cancellationToken)
        {
            // An empty period yields one-minute aggregation, because GetPeriodValue returns
            // Period.MIN1 for empty input.
            var historyPeriod = GetPeriodValue(period, Strings.StringIntervalParameterName);

            HistoryType historyTypeValue;
            if (string.IsNullOrEmpty(historyType))
            {
                historyTypeValue = symbol.HistoryType;
            }
            else if (!Enum.TryParse(historyType, out historyTypeValue))
            {
                throw new ArgumentException(Strings.InvalidHistoryTypePrefix + historyType + Strings.InvalidHistoryTypeSuffix);
            }

            PriceType priceTypeValue;
            if (string.IsNullOrEmpty(priceType))
            {
                priceTypeValue = PriceType.Close;
            }
            else if (!Enum.TryParse(priceType, out priceTypeValue))
            {
                throw new ArgumentException(Strings.NotSupportedDataTypePrefix + priceType + Strings.NotSupportedDataTypeSuffix);
            }

            DateTime fromVal;
            if (string.IsNullOrEmpty(from))
            {
                // With no from value the request starts one day before now, not one minute, since
                // GetPeriodValue is not called. Otherwise the parsed period's length is
                // subtracted, so from is a look-back distance rather than an absolute time.
                fromVal = Core.Instance.TimeUtils.DateTimeUtcNow - TimeSpan.FromDays(1);
            }
            else
            {
                fromVal = Core.Instance.TimeUtils.DateTimeUtcNow - TimeSpan.FromTicks(GetPeriodValue(from, Strings.StringFromParameterName).Ticks);
            }

            // The index is required. Null, empty or non-numeric text fails int.TryParse and is
            // reported, and so is a negative value.
            if (!int.TryParse(index, out var indexValue))
            {
                throw new ArgumentException(Strings.InvalidIndexPrefix + index + Strings.NotSupportedDataTypeSuffix);
            }

            if (indexValue < 0)
            {
                throw new ArgumentException(Strings.InvalidIndexPrefix + indexValue + Strings.NotSupportedDataTypeSuffix);
            }

            // Aggregation depends on the period. A non-tick base period gives time bars. A tick
            // period with a multiplier other than 1 gives tick bars of that many ticks, and a
            // multiplier of 1 gives raw ticks.
            var history = symbol.GetHistory(new HistoryRequestParameters
            {
                Aggregation = historyPeriod.BasePeriod != BasePeriod.Tick
                    ? new HistoryAggregationTime(historyPeriod, historyTypeValue)
                    : historyPeriod.PeriodMultiplier != 1
                        ? new HistoryAggregationTickBars(historyPeriod.PeriodMultiplier, historyTypeValue)
                        : new HistoryAggregationTick(historyTypeValue) as HistoryAggregation,
                FromTime = fromVal,
                CancellationToken = cancellationToken
            });

            // The loaded history can hold fewer items than the index asks for, for example when
            // the from window is short. An index equal to or past the count is reported as out of
            // bounds.
            if (indexValue >= history.Count)
            {
                throw new ArgumentException(Strings.OutOfBound);
            }

            // Indexing counts back from the end. With 5 items, index 0 is the newest and index 4
            // the oldest. The price type then picks one value, Close when none was given.
            return history[indexValue, SeekOriginHistory.End][priceTypeValue];
        }

        /// <summary>
        /// Parses text into a Period by matching the shared regex and reading its interval number
        /// and base period name. Each failing step throws the same format description, which names
        /// the parameter at fault.
        /// </summary>
        private static Period GetPeriodValue(string period, string parameterName)
        {
            if (string.IsNullOrEmpty(period))
            {
                return Period.MIN1;
            }

            string parameterDescription = parameterName + Strings.StringParameterPeriodDecription + period + Strings.StringPeriodDescriptionFormat;

            var match = _regex.Match(period);
            if (!match.Success)
            {
                throw new ArgumentException(parameterDescription);
            }

            if (!int.TryParse(match.Groups[Strings.StringPeriodGroupName].Value.Trim(), out int intervalValue))
            {
                throw new ArgumentException(parameterDescription);
            }

            // Enum.TryParse here is case-sensitive, and it also accepts a numeric string as a
            // BasePeriod value.
            if (!Enum.TryParse(match.Groups[Strings.StringPeriodTypeName].Value.Trim(), out BasePeriod basePeriod))
            {
                throw new ArgumentException(parameterDescription);
            }

            return new Period(basePeriod, intervalValue);
        }
    }
}
