/*
 * Turns vendor data into platform Report objects, from three sources: CSV pages fetched through a
 * site account, the account statement, or trades pulled from the API client. Each builder first
 * adds its columns, then adds one ReportRow per data line, with cells in the same order as the
 * columns and values typed by each column's ComparingType. BuildTradesReport links the builders:
 * it runs the statement builder only to collect charge amounts per symbol and order id, then
 * passes that dictionary to the FIX or CSV trades builder, chosen by the client's connection type.
 * Every builder catches its own exceptions, so callers get whatever was built before a failure,
 * possibly an empty report.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using System.Text.RegularExpressions;
using System.Globalization;

using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;
using Com.Lmax.Api;
using 낗;
using Instrument = Com.Lmax.Api.OrderBook.Instrument;
using Convert = System.Convert;
using 낗낯 = LmaxVendor.LmaxVendorFormattingDescription;

namespace LMAXVendor
{
    /// <summary>
    /// Holds no state except the shared SymbolRegex, and each builder returns a new Report on every
    /// call.
    /// </summary>
    static class LMAXReport
    {
        /// <summary>
        /// Reads a report page, parses it as CSV and takes the first 15 header cells as column
        /// titles. It drops source cells 15 to 18 and formats the price and volume cells with the
        /// symbol matched from cell 3. It returns an empty report when there are fewer than two
        /// lines or on any exception, and this catch does not log.
        /// </summary>
        internal static Report BuildOrdersHistoryReport(ReportRequestParameters parameters, TradingSiteAccount reportLoader, ICollection<MessageSymbol> symbols)
        {
            Report report = new Report();

            try {
                string csv = reportLoader.ReadReportPage(parameters, a.w.낒냮());
                List<string[]> lines = LmaxAccount.ParseCsv(csv);

                if (lines != null && lines.Count > 1) {

                    // The ComparingType given here decides how the switch below parses each cell:
                    // cell 0 is a date, cells 7, 8 and 11 to 14 are numbers, and the rest are
                    // strings.
                    report.AddColumn(lines[0][0], ComparingType.DateTime);
                    report.AddColumn(lines[0][1]);
                    report.AddColumn(lines[0][2]);
                    report.AddColumn(lines[0][3]);
                    report.AddColumn(lines[0][4]);
                    report.AddColumn(lines[0][5]);
                    report.AddColumn(lines[0][6]);
                    report.AddColumn(lines[0][7], ComparingType.Double);
                    report.AddColumn(lines[0][8], ComparingType.Double);
                    report.AddColumn(lines[0][9]);
                    report.AddColumn(lines[0][10]);
                    report.AddColumn(lines[0][11], ComparingType.Double);
                    report.AddColumn(lines[0][12], ComparingType.Double);
                    report.AddColumn(lines[0][13], ComparingType.Double);
                    report.AddColumn(lines[0][14], ComparingType.Double);

                    // These positions are skipped before columnIndex advances, so report column k
                    // holds the k-th kept cell, and cells 0 to 14 map one to one onto the 15
                    // columns.
                    int[] nonVisibleColumns = new int[] { 15, 16, 17, 18 };


                    for (int rowIndex = 1; rowIndex < lines.Count; rowIndex++) {
                        MessageSymbol symbol = null;
                        // Counts only the kept cells and indexes report.Columns, while cellIndex
                        // indexes the raw CSV row.
                        int columnIndex = 0;

                        ReportRow row = new ReportRow();

                        for (int cellIndex = 0; cellIndex < lines[rowIndex].Length; cellIndex++) {
                            IFormattingDescription formatting = null;

                            if (nonVisibleColumns.Contains(cellIndex)) {
                                continue;
                            }

                            if (cellIndex == 3) {
                                // Matches the upper-cased cell 3 against MessageSymbolInfo.Name
                                // and yields null when nothing matches. Cell 3 comes before cells
                                // 11 to 14, so the symbol is set by the time the numeric
                                // formatting below reads it.
                                symbol = symbols.FirstOrDefault(m => (m as MessageSymbolInfo).Name == lines[rowIndex][cellIndex].ToUpper());
                            }

                            string text = lines[rowIndex][cellIndex];
                            object value = null;

                            // Dispatches on the column's declared type, not on the content of the
                            // cell.
                            switch (report.Columns[columnIndex].ValueType) {
                                case ComparingType.String: {
                                        value = text;

                                        break;
                                    }
                                case ComparingType.Double: {
                                        try {
                                            double number = LMAXToolKit.ConvertStrToDouble(text);
                                            value = number;

                                            // A zero value keeps its raw text and gets no
                                            // formatting description, so the symbol is never read
                                            // for it. For a nonzero value with no matched symbol,
                                            // the cast throws, the catch sets value to 0.0 and the
                                            // raw text stays.
                                            if ((double)value != 0) {
                                                switch (cellIndex) {
                                                    case 12:
                                                    case 13: {
                                                            // Prices in cells 12 and 13 are rounded to the
                                                            // precision of the symbol's first tick-list entry
                                                            // and keyed to the symbol Id for price formatting.
                                                            text = number.Format((symbol as MessageSymbolInfo).VariableTickList[0].Precision);
                                                            formatting = new PriceFormattingDescription(number, (symbol as MessageSymbolInfo).Id);

                                                            break;
                                                        }
                                                    case 11: {
                                                            // Lots step logarithm
                                                            int precision = -(int)Math.Log10((symbol as MessageSymbolInfo).LotStep);
                                                            // With the precision computed above, LotStep 0.01
                                                            // gives Log10 of -2 and precision 2, and LotStep 1
                                                            // gives precision 0. LotStep 0.05 gives -1.30, which
                                                            // the int cast truncates to precision 1.
                                                            text = number.Format(precision);
                                                            formatting = new VolumeFormattingDescription(number, (symbol as MessageSymbolInfo).Id);
                                                            break;
                                                        }
                                                    case 14: {
                                                            // Cell 14 keeps its raw text but gets the vendor
                                                            // formatting description, built from the symbol Id
                                                            // and the parsed number.
                                                            formatting = new 낗낯((symbol as MessageSymbolInfo).Id, number);

                                                            break;
                                                        }
                                                }
                                            }
                                        } catch {
                                            // Any failure in parsing or formatting gives the cell
                                            // a value of 0.0 and leaves its displayed text as it
                                            // came from the CSV.
                                            value = 0.0;
                                        }

                                        break;
                                    }
                                case ComparingType.DateTime: {
                                        // When parsing fails, date becomes DateTime.MinValue, and
                                        // the cell still gets a formatting description for that
                                        // value.
                                        DateTime.TryParse(text, out DateTime date);
                                        value = date;
                                        formatting = new DateTimeFormattingDescription(date);

                                        break;
                                    }
                            }

                            
                            // Advances only after a kept cell has been handled, so the next kept
                            // cell reads the type of the next column.
                            columnIndex++;

                            // Each cell carries its displayed text, a typed value used for
                            // comparison, and an optional formatting description.
                            row.AddCell(text, value, formatting);
                        }

                        report.Rows.Add(row);
                    }

                }
            } catch (Exception) {
            }

            return report;
        }

        /// <summary>
        /// Reads the account statement page and builds six visible columns from cells 0 to 5. When
        /// collectCharges is true, it also gathers, for each charge row, the amount keyed by symbol
        /// name and order id. It always assigns chargesBySymbol, which stays empty when nothing
        /// matches or an exception occurs, and it logs any exception.
        /// </summary>
        internal static Report BuildAccountStatementReport(ReportRequestParameters parameters, TradingSiteAccount reportLoader, out Dictionary<string, Dictionary<double, double>> chargesBySymbol, bool collectCharges)
        {
            Report report = new Report();
            // Assigned before the try block, so the out parameter is set even when reading or
            // parsing throws.
            chargesBySymbol = new Dictionary<string, Dictionary<double, double>>();

            try {

                List<string[]> lines = LmaxAccount.ParseCsv(reportLoader.ReadReportPage(parameters, a.w.낒냴()));
                // A statement that has only a header produces no columns, no rows and no charges.
                if (lines.Count > 1) {
                    // Cells 6 and 7 are dropped, so the six columns map to cells 0 to 5 in order.
                    int[] noTypesIndexes = new int[] { 6, 7 };

                    int descriptionIndex = 2;
                    int entryTypeIndex = 1;
                    report.AddColumn(lines[0][0], ComparingType.DateTime);
                    report.AddColumn(lines[0][1]);
                    report.AddColumn(lines[0][2]);
                    report.AddColumn(lines[0][3]);
                    report.AddColumn(lines[0][4], ComparingType.Double);
                    report.AddColumn(lines[0][5], ComparingType.Double);

                    // The language is chosen once, from the exact header text of the description
                    // column, and sets the order-id pattern and the charge label used for every
                    // row.
                    StatementLanguage language = GetStatementLanguage(lines[0][descriptionIndex]);

                    // Joins the pattern for the chosen language with a shared suffix; the order id
                    // is later read from the match group whose key comes from the same source.
                    Regex orderIdRegex = new Regex(GetOrderIdPattern(language) + a.w.낒냖());
                    for (int rowIndex = 1; rowIndex < lines.Count; rowIndex++) {
                        int columnIndex = 0;
                        ReportRow row = new ReportRow();

                        // Skips cells the same way as the header setup, so columnIndex stays in
                        // step with the six columns.
                        for (int cellIndex = 0; cellIndex < lines[rowIndex].Length; cellIndex++) {
                            if (noTypesIndexes.Contains(cellIndex)) {
                                continue;
                            }
                            string text = lines[rowIndex][cellIndex];
                            object value = null;

                            switch (report.Columns[columnIndex].ValueType) {
                                case ComparingType.String: {
                                        value = text;

                                        break;
                                    }
                                case ComparingType.Double: {
                                        try {
                                            value = LMAXToolKit.ConvertStrToDouble(text);
                                        } catch {
                                            value = 0.0;
                                        }

                                        break;
                                    }
                                case ComparingType.DateTime: {
                                        // On failure, date is DateTime.MinValue, and statement
                                        // cells get no formatting description.
                                        DateTime.TryParse(text, out DateTime date);
                                        value = date;

                                        break;
                                    }
                            }

                            columnIndex++;

                            row.AddCell(text, value, null);

                            // Runs once per row, when the loop reaches the entry-type cell at
                            // index 1. Cells 2, 4 and 5 are read straight from the row, so they
                            // need not have been visited yet.
                            if (collectCharges && cellIndex == entryTypeIndex && IsChargeEntry(lines[rowIndex][entryTypeIndex], language)) {

                                string description = lines[rowIndex][2];
                                MatchCollection symbolMatches = SymbolRegex.Matches(description);
                                if (symbolMatches.Count > 0) {
                                    // Only the first symbol match in the description is used, even
                                    // if there are more.
                                    string symbolName = symbolMatches[0].Value;

                                    var orderIdMatch = orderIdRegex.Match(description);
                                    // When no order id matches, the key is 0.0, so all such
                                    // charges for one symbol share a single entry.
                                    double orderId = orderIdMatch.Success ? LMAXToolKit.ConvertStrToDouble(orderIdMatch.Groups[a.w.낒냄()].Value) : 0.0;
                                    // The amount is cell 5 minus cell 4, and an empty cell counts
                                    // as zero. For example, an empty cell 5 and a cell 4 of 1.5
                                    // give -1.5.
                                    double amount = (string.IsNullOrEmpty(lines[rowIndex][5]) ? 0 : LMAXToolKit.ConvertStrToDouble(lines[rowIndex][5])) - (string.IsNullOrEmpty(lines[rowIndex][4]) ? 0 : LMAXToolKit.ConvertStrToDouble(lines[rowIndex][4]));

                                    if (!chargesBySymbol.TryGetValue(symbolName, out var symbolCharges)) {
                                        symbolCharges = new Dictionary<double, double>();
                                        chargesBySymbol[symbolName] = symbolCharges;
                                    }

                                    // Keeps the first nonzero amount for each order: a stored zero
                                    // can be overwritten, but a stored nonzero is not. For
                                    // example, rows of 0, then -1.5, then -2 for the same order
                                    // leave -1.5.
                                    if (!symbolCharges.ContainsKey(orderId) || symbolCharges[orderId] == 0.0) {
                                        chargesBySymbol[symbolName][orderId] = amount;
                                    }
                                }
                            }
                        }
                        report.Rows.Add(row);
                    }

                }

            } catch (Exception ex) {
                Core.Instance.Loggers.Log(ex);
            }

            return report;
        }

        /// <summary>
        /// Compares the header with a fixed set of texts and falls back to 낒낼낟 when none match.
        /// </summary>
        private static StatementLanguage
            GetStatementLanguage(string header)
        {
            StatementLanguage language =
                header == a.w.낒냠() ? StatementLanguage.낒낼낟 :
                header == a.w.낒낔() ? StatementLanguage.낒낼남 :
                header == a.w.낒냩() ? StatementLanguage.낒낼냆 :
                header == a.w.낒냗() ? StatementLanguage.낒낼냘 :
                header == a.w.낒냿() ? StatementLanguage.낒낼낺 :
                StatementLanguage.낒낼낟;

            return language;
        }

        /// <summary>
        /// 낒낼날 shares the pattern of 낒낼낟, and any other value gets the final default pattern.
        /// </summary>
        private static string GetOrderIdPattern(StatementLanguage language)
        {
            string pattern =
                language == StatementLanguage.낒낼낟 ? a.w.낒낫() :
                language == StatementLanguage.낒낼남 ? a.w.낒넊() :
                language == StatementLanguage.낒낼냆 ? a.w.낒냃() :
                language == StatementLanguage.낒낼냘 ? a.w.낒냒() :
                language == StatementLanguage.낒낼낺 ? a.w.낒넇() :
                language == StatementLanguage.낒낼날 ? a.w.낒낫() :
                a.w.낒냾();

            return pattern;
        }

        /// <summary>
        /// Returns true only when the entry type equals the label for the given language; 낒낼날 uses
        /// the label of 낒낼낟, and any language not listed never matches.
        /// </summary>
        private static bool IsChargeEntry(string entryType, StatementLanguage language)
        {
            bool isCharge =
                language == StatementLanguage.낒낼낟 && a.w.낒낖() == entryType ? true :
                language == StatementLanguage.낒낼남 && a.w.낒넃() == entryType ? true :
                language == StatementLanguage.낒낼냆 && a.w.낒냔() == entryType ? true :
                language == StatementLanguage.낒낼냘 && a.w.낒냦() == entryType ? true :
                language == StatementLanguage.낒낼낺 && a.w.낒냳() == entryType ? true :
                language == StatementLanguage.낒낼날 && a.w.낒낖() == entryType ? true :
                false;

            return isCharge;
        }

        /// <summary>
        /// Shared by every call and built once, when the type is initialized; Regex instances can
        /// be used from several threads at once.
        /// </summary>
        private static readonly Regex SymbolRegex = new Regex(a.w.낒넋());

        /// <summary>
        /// Reads the date range from the report settings and fetches trades from the client in
        /// windows no longer than one period. It builds eight columns, plus four charge columns
        /// when chargesBySymbol is given, and logs any exception.
        /// </summary>
        internal static Report BuildFixTradesReport(ReportRequestParameters parameters, LmaxClient client, string accountName, Dictionary<string, Dictionary<double, double>> chargesBySymbol = null)
        {
            Report report = new Report();

            try {
                DateTime fromDate = (DateTime)parameters.ReportType.Settings.GetItemByName(a.w.냊()).Value;
                DateTime toDate = (DateTime)parameters.ReportType.Settings.GetItemByName(a.w.냛()).Value;

                List<LMAXFixTrade> trades;
                // One second short of seven days.
                TimeSpan period = new TimeSpan(6, 23, 59, 59);
                // Longer ranges are split into windows. For a range from day 0 to day 15, the
                // calls cover [0, 6d23:59:59] and [6d23:59:59, 13d23:59:58]. The next end would be
                // 20d23:59:57, past toDate, so the loop stops and the remainder call below covers
                // [13d23:59:58, 15d]. Neighbouring windows share their boundary instant.
                if (period < (toDate - fromDate)) {
                    trades = new List<LMAXFixTrade>();

                    DateTime from = fromDate;
                    DateTime to = fromDate + period;
                    while (to <= toDate) {
                        trades.AddRange(client.GetTrades(from, to));

                        from = from + period;
                        to = to + period;
                    }

                    // Fetches the part after the last full window; it is skipped when the last
                    // window ended exactly on toDate.
                    if (from < toDate)
                        trades.AddRange(client.GetTrades(from, toDate));
                } else {
                    // A range no longer than one period uses a single call.
                    trades = client.GetTrades(fromDate, toDate);
                }

                // The columns must be added in the same order as the AddCell calls for each trade
                // below.
                report.AddColumn(a.w.낼(), ComparingType.DateTime);
                report.AddColumn(a.w.낒냋());
                report.AddColumn(a.w.낒낟(), ComparingType.Int);
                report.AddColumn(a.w.낒냆(), ComparingType.Double);
                report.AddColumn(a.w.낒냘(), ComparingType.Double);
                report.AddColumn(a.w.낒날());
                report.AddColumn(a.w.낒남());
                report.AddColumn(a.w.낒낺());
                if (chargesBySymbol != null) {
                    report.AddColumn(a.w.낒낚(), ComparingType.Double);
                    report.AddColumn(a.w.낒냸(), ComparingType.Double);
                    report.AddColumn(a.w.낒낸(), ComparingType.Double);
                    report.AddColumn(a.w.냇(), ComparingType.Double);
                }

                for (int i = 0; i < trades.Count; i++) {
                    ReportRow row = new ReportRow();

                    row.AddCell(trades[i].TransactTime);
                    row.AddCell(accountName);
                    row.AddCell(trades[i].ExecID);
                    row.AddCell(trades[i].LastQty);
                    row.AddCell(trades[i].LastPx);
                    // A Side of 0 maps to the first label, and any other value maps to the second.
                    row.AddCell(trades[i].Side == 0 ? a.w.낒낽() : a.w.낒낦());
                    row.AddCell(trades[i].OrderID);

                    // Resolves the instrument by SecurityID, converted to a long, just to get its
                    // name for this cell.
                    string instrumentName = client.GetInstrument(Convert.ToInt64(trades[i].SecurityID)).Name;
                    row.AddCell(instrumentName);

                    if (chargesBySymbol != null) {
                        // The first two charge columns are always filled with zero here.
                        row.AddCell(0);
                        row.AddCell(0);

                        // Looks the instrument up again by its upper-cased name. When this returns
                        // null, the row gets only the two zero charge cells, and the last two
                        // charge columns are left without cells.
                        Instrument instrument = client.GetInstrument(instrumentName.ToUpper());

                        if (instrument != null) {
                            // The notional passed in is quantity × price × contract size. For
                            // example, quantity 2 at price 1.1 with contract size 10000 gives
                            // 22000. The result is then negated, so the commission shows as a
                            // charge.
                            double commission = LMAXToolKit.CalculateCommission(instrument, trades[i].LastQty, (decimal)trades[i].LastQty * trades[i].LastPx * instrument.Contract.ContractSize, (decimal)trades[i].LastQty);
                            commission *= -1;

                            row.AddCell(commission);
                            // The collateral comes from the collected charges for this trade's
                            // order id and quantity.
                            row.AddCell(LMAXToolKit.GetDepositCollateralRequirement(chargesBySymbol, trades[i].OrderID, trades[i].LastQty));
                        }

                    }

                    report.Rows.Add(row);
                }
            } catch (Exception ex) {
                Core.Instance.Loggers.Log(ex);
            }

            return report;
        }

        /// <summary>
        /// Reads account statement lines through tradesLoader and keeps the rows whose trade time,
        /// parsed with the given culture, falls within the settings' date range. It builds nine
        /// columns, plus four charge columns when chargesBySymbol is given, and logs any exception.
        /// </summary>
        internal static Report BuildCsvTradesReport(ReportRequestParameters parameters, AccountSiteAccount tradesLoader, CultureInfo culture, string accountName, LmaxClient client, Dictionary<string, Dictionary<double, double>> chargesBySymbol = null)
        {
            Report report = new Report();

            try {
                DateTime fromDate = (DateTime)parameters.ReportType.Settings.GetItemByName(a.w.냊()).Value;
                DateTime toDate = (DateTime)parameters.ReportType.Settings.GetItemByName(a.w.냛()).Value;

                List<string[]> lines;
                string responseText;
                lines = tradesLoader.ReadAccountStatement(parameters, out responseText);

                // A result with only a header returns a report with no columns at all.
                if (lines.Count <= 1)
                    return report;

                report.AddColumn(a.w.낼(), ComparingType.DateTime);
                report.AddColumn(a.w.낒냋());
                report.AddColumn(a.w.낒낟(), ComparingType.Int);
                report.AddColumn(a.w.낒냆(), ComparingType.Double);
                report.AddColumn(a.w.낒냘(), ComparingType.Double);
                report.AddColumn(a.w.낒날());
                report.AddColumn(a.w.낒남());
                report.AddColumn(a.w.낒냵());
                report.AddColumn(a.w.낒낺());
                if (chargesBySymbol != null) {
                    report.AddColumn(a.w.낒낚(), ComparingType.Double);
                    report.AddColumn(a.w.낒냸(), ComparingType.Double);
                    report.AddColumn(a.w.낒낸(), ComparingType.Double);
                    report.AddColumn(a.w.냇(), ComparingType.Double);
                }

                for (int rowIndex = 1; rowIndex < lines.Count; rowIndex++) {

                    DateTimeStyles styles = DateTimeStyles.None;
                    ReportRow row = new ReportRow();

                    // This start value is always overwritten. A failed parse gives MinValue, which
                    // skips the row unless fromDate is MinValue itself.
                    DateTime tradeTime = Core.Instance.TimeUtils.DateTimeUtcNow;
                    DateTime.TryParse(lines[rowIndex][2], culture, styles, out tradeTime);
                    // Both bounds are inclusive.
                    if (tradeTime < fromDate || tradeTime > toDate)
                        continue;

                    string instrumentName = lines[rowIndex][7];
                    double price = LMAXToolKit.ConvertStrToDouble(lines[rowIndex][4].ToLower());
                    double quantity = LMAXToolKit.ConvertStrToDouble(lines[rowIndex][3].ToLower());
                    string orderId = lines[rowIndex][9];

                    // The instrument can be null, and in that case the volume and price formatting
                    // descriptions get a null id.
                    Instrument instrument = client.GetInstrument(instrumentName.ToUpper());

                    row.AddCell(tradeTime, new DateTimeFormattingDescription(tradeTime));
                    row.AddCell(accountName);
                    row.AddCell(lines[rowIndex][0]);
                    row.AddCell(quantity, new VolumeFormattingDescription(quantity, instrument != null ? instrument.Id.ToString() : null));
                    row.AddCell(price, new PriceFormattingDescription(price, instrument != null ? instrument.Id.ToString() : null));
                    // The side comes from the sign of quantity, and zero counts as the second
                    // label.
                    row.AddCell(quantity > 0 ? a.w.낒낽() : a.w.낒낦());
                    row.AddCell(orderId);
                    row.AddCell(lines[rowIndex][13].Replace(a.w.낒냚(), string.Empty));

                    // When no instrument matches, the row ends after the eight cells above, and
                    // the instrument-name and charge columns get no cells.
                    if (instrument != null) {
                        row.AddCell(instrument.Name.ToUpper());
                        if (chargesBySymbol != null) {
                            row.AddCell(0);
                            row.AddCell(0);

                            // The commission uses the absolute size, since the sign of quantity
                            // encodes the side, but the collateral lookup below still receives the
                            // signed quantity.
                            double absQuantity = Math.Abs(quantity);
                            double commission = LMAXToolKit.CalculateCommission(instrument, absQuantity, (decimal)absQuantity * (decimal)price * instrument.Contract.ContractSize, (decimal)absQuantity);
                            commission *= -1;

                            row.AddCell(commission);
                            row.AddCell(LMAXToolKit.GetDepositCollateralRequirement(chargesBySymbol, orderId, quantity));
                        }

                    }

                    report.Rows.Add(row);
                }
            } catch (Exception ex) {
                Core.Instance.Loggers.Log(ex);
            }

            return report;

        }

        /// <summary>
        /// Reads the page fetched with the same key as the orders history and builds 21 columns.
        /// Each row maps selected CSV cells and fills the rest with the account name, a fixed text,
        /// zeros and the parts of the trade date. It logs any exception.
        /// </summary>
        internal static Report BuildTradesExportReport(ReportRequestParameters parameters, TradingSiteAccount reportLoader, string accountName)
        {
            Report report = new Report();

            try {
                var lines = LmaxAccount.ParseCsv(reportLoader.ReadReportPage(parameters, a.w.낒냮()));

                if (lines.Count > 1) {

                    report.AddColumn(a.w.낒냇());
                    report.AddColumn(a.w.낒넁());
                    report.AddColumn(a.w.낒넏());
                    report.AddColumn(a.w.낒냧());
                    report.AddColumn(a.w.낒냪());
                    report.AddColumn(a.w.낒냟());
                    report.AddColumn(a.w.낒넑(), ComparingType.Double);
                    report.AddColumn(a.w.낒낵(), ComparingType.Double);
                    report.AddColumn(a.w.낒났());
                    report.AddColumn(a.w.낒낡(), ComparingType.DateTime);

                    report.AddColumn(a.w.낒낲());
                    report.AddColumn(a.w.낒낕());
                    report.AddColumn(a.w.낒낢(), ComparingType.Double);
                    report.AddColumn(a.w.낒낶());
                    report.AddColumn(a.w.낒낾());
                    report.AddColumn(a.w.낒낓(), ComparingType.Double);
                    report.AddColumn(a.w.낒낻(), ComparingType.Double);
                    report.AddColumn(a.w.낒냐(), ComparingType.Double);
                    report.AddColumn(a.w.낒냝(), ComparingType.Double);
                    report.AddColumn(a.w.낒냜());
                    report.AddColumn(a.w.낒냻(), ComparingType.Double);

                    for (int rowIndex = 1; rowIndex < lines.Count; rowIndex++) {
                        ReportRow row = new ReportRow();

                        string instrumentName = lines[rowIndex][3];
                        double limitPrice = LMAXToolKit.ConvertStrToDouble(lines[rowIndex][12]);
                        double stopPrice = LMAXToolKit.ConvertStrToDouble(lines[rowIndex][13]);
                        double quantity = LMAXToolKit.ConvertStrToDouble(lines[rowIndex][11].ToLower());
                        string orderType = lines[rowIndex][10];
                        // Replaces the order type when it contains a marker text, or when the
                        // limit and stop prices are both nonzero and differ. For example, limit
                        // 1.2 with stop 1.1 is replaced, while limit 1.2 with stop 1.2 is kept.
                        if (orderType.Contains(a.w.낒냁()) || (limitPrice != 0d && stopPrice != 0d && limitPrice != stopPrice)) {
                            orderType = a.w.낒냱();
                        }

                        DateTime time = Core.Instance.TimeUtils.DateTimeUtcNow;
                        // The start value is overwritten, and a failed parse leaves
                        // DateTime.MinValue.
                        DateTime.TryParse(lines[rowIndex][0], out time);

                        row.AddCell(accountName);
                        row.AddCell(instrumentName);
                        row.AddCell(lines[rowIndex][5].ToLower());
                        row.AddCell(orderType);
                        row.AddCell(lines[rowIndex][1]);
                        row.AddCell(lines[rowIndex][6]);
                        // Shows the limit price when it is nonzero and the stop price otherwise.
                        row.AddCell(limitPrice != 0 ? limitPrice : stopPrice);
                        row.AddCell(quantity);

                        row.AddCell(lines[rowIndex][9]);
                        row.AddCell(time);
                        row.AddCell(a.w.날());
                        row.AddCell(accountName);
                        row.AddCell(0d);
                        row.AddCell(accountName);
                        row.AddCell(a.w.날());
                        // The day, month and year are added as integers under the last Double
                        // columns set up above.
                        row.AddCell(time.Day);
                        row.AddCell(time.Month);
                        row.AddCell(time.Year);
                        row.AddCell(0d);
                        row.AddCell(a.w.날());
                        row.AddCell(0d);

                        report.Rows.Add(row);
                    }
                }
            } catch (Exception ex) {
                Core.Instance.Loggers.Log(ex);
            }

            return report;
        }

        /// <summary>
        /// Runs the statement builder only for its charges and discards its report. Because the
        /// dictionary is never null, the charge columns always appear. It uses the FIX trades
        /// builder for NET_AND_FIX connections and otherwise the CSV builder, with the report
        /// loader's page culture.
        /// </summary>
        internal static Report BuildTradesReport(ReportRequestParameters parameters, LmaxClient client, AccountSiteAccount tradesLoader, TradingSiteAccount reportLoader, string accountName)
        {
            Dictionary<string, Dictionary<double, double>> chargesBySymbol;
            BuildAccountStatementReport(parameters, reportLoader, out chargesBySymbol, true);

            if (client.connectionType == LmaxClientConnectionType.NET_AND_FIX) {
                return BuildFixTradesReport(parameters, client, accountName, chargesBySymbol);
            } else {
                return BuildCsvTradesReport(parameters, tradesLoader, reportLoader.PageCultureInfo, accountName, client, chargesBySymbol);
            }
        }
    }
}
