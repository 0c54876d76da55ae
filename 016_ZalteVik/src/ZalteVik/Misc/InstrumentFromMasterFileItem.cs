/*
 * Row model for an instrument master CSV file. Each property is mapped by header name through
 * CsvHelper's Name attribute, so the column order in the file does not matter. Every field is kept
 * as a raw string, including sizes, precisions, strike values and dates, so parsing them and
 * handling their culture is up to the code that uses the rows.
 */
using CsvHelper.Configuration.Attributes;
using System;

namespace ZalteVik.Misc
{
    internal class InstrumentFromMasterFileItem
    {
        /// <summary>
        /// The header text must match these names. With CsvHelper's default settings the match is
        /// case-sensitive, and a header missing one of them makes record mapping fail, so every
        /// column must be present even when its cells are empty.
        /// </summary>
        [Name("Id")]
        public string Id { get; set; }

        [Name("Name")]
        public string Name { get; set; }

        [Name("LocalId")]
        public string LocalId { get; set; }

        [Name("Description")]
        public string Description { get; set; }

        [Name("FeedName")]
        public string FeedName { get; set; }

        [Name("State")]
        public string State { get; set; }

        [Name("Type")]
        public string Type { get; set; }

        /// <summary>
        /// Kept as text, so an empty or malformed cell does not fail the CSV read.
        /// </summary>
        [Name("LotSize")]
        public string LotSize { get; set; }

        [Name("TickSize")]
        public string TickSize { get; set; }

        [Name("ExchangeId")]
        public string ExchangeId { get; set; }

        [Name("SessionSetGroupId")]
        public string SessionSetGroupId { get; set; }

        [Name("DefaultHistoryType")]
        public string DefaultHistoryType { get; set; }

        [Name("DeltaCalculationType")]
        public string DeltaCalculationType { get; set; }

        [Name("BaseAssetName")]
        public string BaseAssetName { get; set; }

        [Name("BaseAssetPrecision")]
        public string BaseAssetPrecision { get; set; }

        [Name("QuoteAssetName")]
        public string QuoteAssetName { get; set; }

        [Name("QuoteAssetPrecision")]
        public string QuoteAssetPrecision { get; set; }

        [Name("FuturesInfoSpotId")]
        public string FuturesInfoSpotId { get; set; }

        [Name("FuturesInfoUnderlierId")]
        public string FuturesInfoUnderlierId { get; set; }

        /// <summary>
        /// The expiration dates are strings too, so no date format or culture is applied while
        /// reading.
        /// </summary>
        [Name("FuturesInfoExpirationDate")]
        public string FuturesInfoExpirationDate{ get; set; }

        [Name("FuturesInfoRoot")]
        public string FuturesInfoRoot { get; set; }

        [Name("OptionInfoUnderlierId")]
        public string OptionInfoUnderlierId { get; set; }

        [Name("OptionInfoStrikePrice")]
        public string OptionInfoStrikePrice { get; set; }

        [Name("OptionInfoStrikeMultiplier")]
        public string OptionInfoStrikeMultiplier { get; set; }

        [Name("OptionInfoSeriesName")]
        public string OptionInfoSeriesName { get; set; }

        [Name("OptionInfoOptionType")]
        public string OptionInfoOptionType { get; set; }

        [Name("OptionInfoExpirationDate")]
        public string OptionInfoExpirationDate { get; set; }

        [Name("ExchangeToken")]
        public string ExchangeToken { get; set; }
    }
}
