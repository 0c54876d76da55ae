/*
 * Resolves a time-zone identifier string to a system TimeZoneInfo, returning null instead of
 * throwing when no zone can be found. The one public method first looks the identifier up in a
 * private static table that maps constants from TimeZoneMapIANA onto constants from
 * TimeZoneMapMicrosoft, so several alternative spellings collapse onto one system id. An
 * identifier that is not a key in that table is passed to the system lookup unchanged. The table
 * is built once, before the method's first use, and nothing here writes to it afterwards, so calls
 * need no set-up order and share no changing state. Callers get a TimeZoneInfo or null and must
 * handle the null.
 */
using System;
using System.Collections.Generic;
using LMAXVendor.Constants;

namespace LMAXVendor
{
    /// <summary>
    /// Static and internal, so it is used through the type name and only from within this assembly.
    /// It has no instances, and its single field is the read-only lookup table at the bottom. That
    /// field is set up by the type initializer, which runs before the method can execute even
    /// though the field is declared after the method.
    /// </summary>
    internal static class TimeZoneUtility
    {
        /// <summary>
        /// Tries three outcomes in order: null for a null id, the system zone named by the table's
        /// value when the id is a table key, and otherwise the system zone whose id equals the
        /// input, with null if that fails. The table decides the result whenever it has the key;
        /// the system is asked for the raw input only when the table has no entry. For example, an
        /// input equal to TimeZoneMapIANA.UTC_ETC_UTC is never passed to the system;
        /// TimeZoneMapMicrosoft.UTC is passed instead.
        /// </summary>
        public static TimeZoneInfo ConvertIANAtoTimeZoneInfo(string timeZoneId)
        {
            // This guard must come first, because Dictionary.ContainsKey throws
            // ArgumentNullException for a null key and FindSystemTimeZoneById also rejects null.
            // Without it, a null id would throw instead of giving the documented null result.
            if (timeZoneId == null)
            {
                // Null here means the same thing to the caller as an unknown zone; the two cases
                // are not told apart.
                return null;
            }

            // The dictionary uses the default string comparer, so the match is ordinal and
            // case-sensitive: an input that differs from a key only in letter case misses here and
            // falls through to the system lookup. The key is looked up twice, once here and once
            // by the indexer on the next line.
            if (IanaToTimeZoneIdDictionary.ContainsKey(timeZoneId))
            {
                // This call sits outside the try block. If the mapped system id is not present on
                // the host, the exception from FindSystemTimeZoneById reaches the caller instead
                // of becoming a null result. The raw-input fallback below is not tried for ids
                // that are table keys.
                return TimeZoneInfo.FindSystemTimeZoneById(IanaToTimeZoneIdDictionary[timeZoneId]);
            }

            // Fallback for ids the table does not list. The input may already be a name the system
            // recognises, and in that case it is used as is, with no translation.
            try
            {
                // Example: an input that is not among the table's keys but matches a zone
                // installed on the host returns that zone directly. An input the host does not
                // know throws inside FindSystemTimeZoneById and is turned into null by the catch
                // below.
                return TimeZoneInfo.FindSystemTimeZoneById(timeZoneId);
            }
            catch
            {
                // The bare catch handles every exception type from the lookup, so not-found,
                // invalid-data and any other failure all give the same null result. No detail
                // about the cause is kept or passed on.
                return null;
            }
        }

        /// <summary>
        /// Maps alternative identifiers to one system time-zone id each. Many keys share the same
        /// value, so adding an alias only needs a new pair. The collection initializer calls Add
        /// for each pair, so two keys with equal strings would throw while the type initializer
        /// runs. That would make every later use of the class fail with
        /// TypeInitializationException. The key constants must therefore be distinct values, not
        /// just distinct names. Every value must be an id the host's FindSystemTimeZoneById
        /// accepts, because failures for mapped ids are not caught in the method above.
        /// </summary>
        private static readonly Dictionary<string, string> IanaToTimeZoneIdDictionary = new Dictionary<string, string>
        {
            { TimeZoneMapIANA.ALASKAN_STANDARD_TIME_HADT, TimeZoneMapMicrosoft.ALASKAN_STANDARD_TIME },
            { TimeZoneMapIANA.ALASKAN_STANDARD_TIME_AKST, TimeZoneMapMicrosoft.ALASKAN_STANDARD_TIME },
            { TimeZoneMapIANA.ALASKAN_STANDARD_TIME_AKST_AKDT, TimeZoneMapMicrosoft.ALASKAN_STANDARD_TIME },
            { TimeZoneMapIANA.ALASKAN_STANDARD_TIME_AKT, TimeZoneMapMicrosoft.ALASKAN_STANDARD_TIME },
            { TimeZoneMapIANA.ALASKAN_STANDARD_TIME_AK, TimeZoneMapMicrosoft.ALASKAN_STANDARD_TIME },
            { TimeZoneMapIANA.PACIFIC_STANDARD_TIME_PT, TimeZoneMapMicrosoft.PACIFIC_STANDARD_TIME },
            { TimeZoneMapIANA.PACIFIC_STANDARD_TIME_MEXICO_BC, TimeZoneMapMicrosoft.PACIFIC_STANDARD_TIME },
            { TimeZoneMapIANA.PACIFIC_STANDARD_TIME_PST_PDT, TimeZoneMapMicrosoft.PACIFIC_STANDARD_TIME },
            { TimeZoneMapIANA.PACIFIC_STANDARD_TIME_PST, TimeZoneMapMicrosoft.PACIFIC_STANDARD_TIME },
            { TimeZoneMapIANA.PACIFIC_STANDARD_TIME_PDT, TimeZoneMapMicrosoft.PACIFIC_STANDARD_TIME },
            { TimeZoneMapIANA.UTC_U, TimeZoneMapMicrosoft.UTC },
            { TimeZoneMapIANA.UTC_UT, TimeZoneMapMicrosoft.UTC },
            { TimeZoneMapIANA.UTC_UTC, TimeZoneMapMicrosoft.UTC },
            { TimeZoneMapIANA.UTC_ETC_UTC, TimeZoneMapMicrosoft.UTC },
            { TimeZoneMapIANA.UTC_ETC_UCT, TimeZoneMapMicrosoft.UTC },
            { TimeZoneMapIANA.ROMANCE_STANDARD_TIME_CET, TimeZoneMapMicrosoft.ROMANCE_STANDARD_TIME },
            { TimeZoneMapIANA.ROMANCE_STANDARD_TIME_CEST, TimeZoneMapMicrosoft.ROMANCE_STANDARD_TIME },
            { TimeZoneMapIANA.ROMANCE_STANDARD_TIME_CET_CEST, TimeZoneMapMicrosoft.ROMANCE_STANDARD_TIME },
            { TimeZoneMapIANA.ROMANCE_STANDARD_TIME_MET, TimeZoneMapMicrosoft.ROMANCE_STANDARD_TIME },
            { TimeZoneMapIANA.ROMANCE_STANDARD_TIME_NOT_USED_WET, TimeZoneMapMicrosoft.ROMANCE_STANDARD_TIME },
            { TimeZoneMapIANA.GMT_STANDARD_TIME_GMT, TimeZoneMapMicrosoft.GMT_STANDARD_TIME },
            { TimeZoneMapIANA.GMT_STANDARD_TIME_GMT_BST, TimeZoneMapMicrosoft.GMT_STANDARD_TIME },
            { TimeZoneMapIANA.GMT_STANDARD_TIME_UK, TimeZoneMapMicrosoft.GMT_STANDARD_TIME },
            { TimeZoneMapIANA.GMT_STANDARD_TIME_GB, TimeZoneMapMicrosoft.GMT_STANDARD_TIME },
            { TimeZoneMapIANA.GMT_STANDARD_TIME_GB_EIRE, TimeZoneMapMicrosoft.GMT_STANDARD_TIME },
            { TimeZoneMapIANA.GMT_STANDARD_TIME_UZ, TimeZoneMapMicrosoft.GMT_STANDARD_TIME },
            { TimeZoneMapIANA.NORTH_ASIA_STANDARD_TIME_UTC5, TimeZoneMapMicrosoft.NORTH_ASIA_STANDARD_TIME },
            { TimeZoneMapIANA.NORTH_ASIA_STANDARD_TIME_UTC6, TimeZoneMapMicrosoft.NORTH_ASIA_STANDARD_TIME },
            { TimeZoneMapIANA.NORTH_ASIA_STANDARD_TIME_UTC7, TimeZoneMapMicrosoft.NORTH_ASIA_STANDARD_TIME },
            { TimeZoneMapIANA.NORTH_ASIA_STANDARD_TIME_UTC8, TimeZoneMapMicrosoft.NORTH_ASIA_STANDARD_TIME },
            { TimeZoneMapIANA.NORTH_ASIA_STANDARD_TIME_UTC9, TimeZoneMapMicrosoft.NORTH_ASIA_STANDARD_TIME },
            { TimeZoneMapIANA.GTB_STANDARD_TIME_GTB, TimeZoneMapMicrosoft.GTB_STANDARD_TIME },
            { TimeZoneMapIANA.GTB_STANDARD_TIME_CYPRUS, TimeZoneMapMicrosoft.GTB_STANDARD_TIME },
            { TimeZoneMapIANA.GTB_STANDARD_TIME_ROC, TimeZoneMapMicrosoft.GTB_STANDARD_TIME },
            { TimeZoneMapIANA.EASTERN_STANDARD_TIME_EST, TimeZoneMapMicrosoft.EASTERN_STANDARD_TIME },
            { TimeZoneMapIANA.EASTERN_STANDARD_TIME_EST_EDT, TimeZoneMapMicrosoft.EASTERN_STANDARD_TIME },
            { TimeZoneMapIANA.EASTERN_STANDARD_TIME_CUBA_EDT, TimeZoneMapMicrosoft.EASTERN_STANDARD_TIME },
            { TimeZoneMapIANA.EASTERN_STANDARD_TIME_CUBA_CST, TimeZoneMapMicrosoft.EASTERN_STANDARD_TIME },
            { TimeZoneMapIANA.EASTERN_STANDARD_TIME_US_CASELOPPARKE, TimeZoneMapMicrosoft.EASTERN_STANDARD_TIME },
            { TimeZoneMapIANA.E_EUROPE_STANDARD_TIME_EET, TimeZoneMapMicrosoft.E_EUROPE_STANDARD_TIME },
            { TimeZoneMapIANA.E_EUROPE_STANDARD_TIME_LYST, TimeZoneMapMicrosoft.E_EUROPE_STANDARD_TIME },
            { TimeZoneMapIANA.E_EUROPE_STANDARD_TIME_LYDT, TimeZoneMapMicrosoft.E_EUROPE_STANDARD_TIME },
            { TimeZoneMapIANA.E_EUROPE_STANDARD_TIME_BELARUS, TimeZoneMapMicrosoft.E_EUROPE_STANDARD_TIME },
            { TimeZoneMapIANA.CENTRAL_STANDARD_TIME_CST, TimeZoneMapMicrosoft.CENTRAL_STANDARD_TIME },
            { TimeZoneMapIANA.CENTRAL_STANDARD_TIME_CONCEPTION, TimeZoneMapMicrosoft.CENTRAL_STANDARD_TIME },
            { TimeZoneMapIANA.CENTRAL_STANDARD_TIME_PY, TimeZoneMapMicrosoft.CENTRAL_STANDARD_TIME },
            { TimeZoneMapIANA.CENTRAL_STANDARD_TIME_US_INDIANA_KNOX, TimeZoneMapMicrosoft.CENTRAL_STANDARD_TIME },
            { TimeZoneMapIANA.CENTRAL_STANDARD_TIME_US_IL_CHICAGO, TimeZoneMapMicrosoft.CENTRAL_STANDARD_TIME },
            { TimeZoneMapIANA.CENTRAL_STANDARD_TIME_US_INDIANA_TELL_CITY, TimeZoneMapMicrosoft.CENTRAL_STANDARD_TIME },
            { TimeZoneMapIANA.CENTRAL_STANDARD_TIME_US_LOUISVILLE, TimeZoneMapMicrosoft.CENTRAL_STANDARD_TIME },
            { TimeZoneMapIANA.CENTRAL_STANDARD_TIME_US_MARENGO, TimeZoneMapMicrosoft.CENTRAL_STANDARD_TIME },
            { TimeZoneMapIANA.CENTRAL_STANDARD_TIME_US_MONTICELLO, TimeZoneMapMicrosoft.CENTRAL_STANDARD_TIME },
            { TimeZoneMapIANA.CENTRAL_STANDARD_TIME_US_MATAMOROS, TimeZoneMapMicrosoft.CENTRAL_STANDARD_TIME },
            { TimeZoneMapIANA.CENTRAL_STANDARD_TIME_US_MENOMINEE, TimeZoneMapMicrosoft.CENTRAL_STANDARD_TIME },
            { TimeZoneMapIANA.CENTRAL_STANDARD_TIME_US_NORTH_DAKOTA_CENTER, TimeZoneMapMicrosoft.CENTRAL_STANDARD_TIME },
            { TimeZoneMapIANA.CENTRAL_STANDARD_TIME_US_INDIANA_PETERSBURG, TimeZoneMapMicrosoft.CENTRAL_STANDARD_TIME },
            { TimeZoneMapIANA.CENTRAL_STANDARD_TIME_US_INDIANA_VINCENNES, TimeZoneMapMicrosoft.CENTRAL_STANDARD_TIME },
            { TimeZoneMapIANA.CENTRAL_STANDARD_TIME_US_INDIANA_WINAMAC, TimeZoneMapMicrosoft.CENTRAL_STANDARD_TIME },
            { TimeZoneMapIANA.MOUNTAIN_STANDARD_TIME_MST, TimeZoneMapMicrosoft.MOUNTAIN_STANDARD_TIME },
            { TimeZoneMapIANA.MOUNTAIN_STANDARD_TIME_PNT_PHX, TimeZoneMapMicrosoft.MOUNTAIN_STANDARD_TIME },
            { TimeZoneMapIANA.MOUNTAIN_STANDARD_TIME_US_MOUNTAIN, TimeZoneMapMicrosoft.MOUNTAIN_STANDARD_TIME },
            { TimeZoneMapIANA.W_CENTRAL_AFRICA_STANDARD_TIME_NG, TimeZoneMapMicrosoft.W_CENTRAL_AFRICA_STANDARD_TIME },
            { TimeZoneMapIANA.W_CENTRAL_AFRICA_STANDARD_TIME_CD, TimeZoneMapMicrosoft.W_CENTRAL_AFRICA_STANDARD_TIME },
            { TimeZoneMapIANA.W_CENTRAL_AFRICA_STANDARD_TIME_WAT, TimeZoneMapMicrosoft.W_CENTRAL_AFRICA_STANDARD_TIME },
            { TimeZoneMapIANA.W_CENTRAL_AFRICA_STANDARD_TIME_TD, TimeZoneMapMicrosoft.W_CENTRAL_AFRICA_STANDARD_TIME },
            { TimeZoneMapIANA.AMERICAN_STANDARD_TIME_INDIANA_INDIANAPOLIS, TimeZoneMapMicrosoft.AMERICAN_STANDARD_TIME },
            { TimeZoneMapIANA.AMERICAN_STANDARD_TIME_US_INDIANA_MARENGO, TimeZoneMapMicrosoft.AMERICAN_STANDARD_TIME },
            { TimeZoneMapIANA.AMERICAN_STANDARD_TIME_US_INDIANA_VINCENNES, TimeZoneMapMicrosoft.AMERICAN_STANDARD_TIME },
            { TimeZoneMapIANA.AMERICAN_STANDARD_TIME_US_INDIANA_WINAMAC, TimeZoneMapMicrosoft.AMERICAN_STANDARD_TIME },
            { TimeZoneMapIANA.AMERICAN_STANDARD_TIME_CA_IQALUIT, TimeZoneMapMicrosoft.AMERICAN_STANDARD_TIME },
            { TimeZoneMapIANA.AMERICAN_STANDARD_TIME_ES_LAZARO_CARDENAS, TimeZoneMapMicrosoft.AMERICAN_STANDARD_TIME },
            { TimeZoneMapIANA.AMERICAN_STANDARD_TIME_CA_PANGNIRTUNG, TimeZoneMapMicrosoft.AMERICAN_STANDARD_TIME },
            { TimeZoneMapIANA.FLE_STANDARD_TIME_FLE, TimeZoneMapMicrosoft.FLE_STANDARD_TIME },
            { TimeZoneMapIANA.FLE_STANDARD_TIME_ZP2, TimeZoneMapMicrosoft.FLE_STANDARD_TIME },
            { TimeZoneMapIANA.FLE_STANDARD_TIME_ZP3, TimeZoneMapMicrosoft.FLE_STANDARD_TIME },
            { TimeZoneMapIANA.FLE_STANDARD_TIME_ZP4, TimeZoneMapMicrosoft.FLE_STANDARD_TIME },
            { TimeZoneMapIANA.FLE_STANDARD_TIME_ZP5, TimeZoneMapMicrosoft.FLE_STANDARD_TIME },
            { TimeZoneMapIANA.FLE_STANDARD_TIME_UA, TimeZoneMapMicrosoft.FLE_STANDARD_TIME },
            { TimeZoneMapIANA.FLE_STANDARD_TIME_HONGKONG, TimeZoneMapMicrosoft.FLE_STANDARD_TIME },
            { TimeZoneMapIANA.ATLANTIC_STANDARD_TIME_AT, TimeZoneMapMicrosoft.ATLANTIC_STANDARD_TIME },
            { TimeZoneMapIANA.ATLANTIC_STANDARD_TIME_ADT_AST, TimeZoneMapMicrosoft.ATLANTIC_STANDARD_TIME },
            { TimeZoneMapIANA.ATLANTIC_STANDARD_TIME_ADT, TimeZoneMapMicrosoft.ATLANTIC_STANDARD_TIME },
            { TimeZoneMapIANA.ATLANTIC_STANDARD_TIME_CA_GOOSE_BAY, TimeZoneMapMicrosoft.ATLANTIC_STANDARD_TIME },
            { TimeZoneMapIANA.ATLANTIC_STANDARD_TIME_CA_HALIFAX, TimeZoneMapMicrosoft.ATLANTIC_STANDARD_TIME },
            { TimeZoneMapIANA.ATLANTIC_STANDARD_TIME_CA_GLACE_BAY, TimeZoneMapMicrosoft.ATLANTIC_STANDARD_TIME },
            { TimeZoneMapIANA.ATLANTIC_STANDARD_TIME_CA_MONCTON, TimeZoneMapMicrosoft.ATLANTIC_STANDARD_TIME },
            { TimeZoneMapIANA.ATLANTIC_STANDARD_TIME_CA_THULE, TimeZoneMapMicrosoft.ATLANTIC_STANDARD_TIME },
            { TimeZoneMapIANA.TOKYO_STANDARD_TIME_JST, TimeZoneMapMicrosoft.TOKYO_STANDARD_TIME },
            { TimeZoneMapIANA.TOKYO_STANDARD_TIME_JST_JDT, TimeZoneMapMicrosoft.TOKYO_STANDARD_TIME },
            { TimeZoneMapIANA.TOKYO_STANDARD_TIME_JAPAN, TimeZoneMapMicrosoft.TOKYO_STANDARD_TIME },
            { TimeZoneMapIANA.TOKYO_STANDARD_TIME_ROK, TimeZoneMapMicrosoft.TOKYO_STANDARD_TIME },
            { TimeZoneMapIANA.MENGOLIA_STANDARD_TIME_MONGOLIA_UTC78, TimeZoneMapMicrosoft.MENGOLIA_STANDARD_TIME },
            { TimeZoneMapIANA.MENGOLIA_STANDARD_VST, TimeZoneMapMicrosoft.MENGOLIA_STANDARD_TIME },
            { TimeZoneMapIANA.MENGOLIA_STANDARD_HOVT, TimeZoneMapMicrosoft.MENGOLIA_STANDARD_TIME },
            { TimeZoneMapIANA.W_EUROPOE_TIME_ARST, TimeZoneMapMicrosoft.W_EUROPOE_TIME },
            { TimeZoneMapIANA.W_EUROPOE_TIME_ARDT, TimeZoneMapMicrosoft.W_EUROPOE_TIME },
            { TimeZoneMapIANA.W_EUROPOE_TIME_ARST_ARDT, TimeZoneMapMicrosoft.W_EUROPOE_TIME },
            { TimeZoneMapIANA.W_EUROPOE_TIME_DE_BUSINGEN, TimeZoneMapMicrosoft.W_EUROPOE_TIME },
            { TimeZoneMapIANA.W_EUROPOE_TIME_SE, TimeZoneMapMicrosoft.W_EUROPOE_TIME },
            { TimeZoneMapIANA.W_EUROPOE_TIME_SJ, TimeZoneMapMicrosoft.W_EUROPOE_TIME },
            { TimeZoneMapIANA.CENTRAL_EUROPEAN_TIME_ARST, TimeZoneMapMicrosoft.CENTRAL_EUROPEAN_TIME },
            { TimeZoneMapIANA.CENTRAL_EUROPEAN_TIME_ARDT, TimeZoneMapMicrosoft.CENTRAL_EUROPEAN_TIME },
            { TimeZoneMapIANA.CENTRAL_EUROPEAN_TIME_ARST_ARDT, TimeZoneMapMicrosoft.CENTRAL_EUROPEAN_TIME },
            { TimeZoneMapIANA.CENTRAL_EUROPEAN_TIME_SJ, TimeZoneMapMicrosoft.CENTRAL_EUROPEAN_TIME },
            { TimeZoneMapIANA.CENTRAL_EUROPEAN_TIME_SE, TimeZoneMapMicrosoft.CENTRAL_EUROPEAN_TIME },
            { TimeZoneMapIANA.CENTRAL_EUROPEAN_TIME_HU, TimeZoneMapMicrosoft.CENTRAL_EUROPEAN_TIME },
            { TimeZoneMapIANA.CENTRAL_EUROPEAN_TIME_PL, TimeZoneMapMicrosoft.CENTRAL_EUROPEAN_TIME },
            { TimeZoneMapIANA.CENTRAL_EUROPEAN_TIME_DE_BUSINGEN, TimeZoneMapMicrosoft.CENTRAL_EUROPEAN_TIME },
            { TimeZoneMapIANA.CENTRAL_EUROPEAN_TIME_CET_CEST, TimeZoneMapMicrosoft.CENTRAL_EUROPEAN_TIME },
            { TimeZoneMapIANA.CENTRAL_EUROPEAN_TIME_CET_CST, TimeZoneMapMicrosoft.CENTRAL_EUROPEAN_TIME },
            { TimeZoneMapIANA.CENTRAL_EUROPEAN_TIME_PMST_PMDT, TimeZoneMapMicrosoft.CENTRAL_EUROPEAN_TIME },
            { TimeZoneMapIANA.W_AUSTRALIA_STANDARD_TIME_GET, TimeZoneMapMicrosoft.W_AUSTRALIA_STANDARD_TIME },
            { TimeZoneMapIANA.W_AUSTRALIA_STANDARD_TIME_AWST, TimeZoneMapMicrosoft.W_AUSTRALIA_STANDARD_TIME },
            { TimeZoneMapIANA.W_AUSTRALIA_STANDARD_TIME_AWST_AWDT, TimeZoneMapMicrosoft.W_AUSTRALIA_STANDARD_TIME },
            { TimeZoneMapIANA.W_AUSTRALIA_STANDARD_TIME_AU_WEST, TimeZoneMapMicrosoft.W_AUSTRALIA_STANDARD_TIME },
            { TimeZoneMapIANA.W_AUSTRALIA_STANDARD_TIME_WT, TimeZoneMapMicrosoft.W_AUSTRALIA_STANDARD_TIME },
            { TimeZoneMapIANA.SOUTH_AFRICA_TIME_SAST, TimeZoneMapMicrosoft.SOUTH_AFRICA_TIME },
            { TimeZoneMapIANA.SOUTH_AFRICA_TIME_AST, TimeZoneMapMicrosoft.SOUTH_AFRICA_TIME },
            { TimeZoneMapIANA.SOUTH_AFRICA_TIME_SA_PRETORIA, TimeZoneMapMicrosoft.SOUTH_AFRICA_TIME },
            { TimeZoneMapIANA.SOUTH_AFRICA_TIME_KWSH_MASERU, TimeZoneMapMicrosoft.SOUTH_AFRICA_TIME },
            { TimeZoneMapIANA.SOUTH_AFRICA_TIME_SVSH_MBABANE, TimeZoneMapMicrosoft.SOUTH_AFRICA_TIME },
            { TimeZoneMapIANA.HAITI_STANDARD_TIME_ET_PORTAU_PRINCE, TimeZoneMapMicrosoft.HAITI_STANDARD_TIME },
            { TimeZoneMapIANA.HAITI_STANDARD_TIME_US_CHCIAGO, TimeZoneMapMicrosoft.HAITI_STANDARD_TIME },
            { TimeZoneMapIANA.HAITI_STANDARD_TIME_US_INDIANA_KNOX, TimeZoneMapMicrosoft.HAITI_STANDARD_TIME },
            { TimeZoneMapIANA.HAITI_STANDARD_TIME_US_INDIANA_TELL_CITY, TimeZoneMapMicrosoft.HAITI_STANDARD_TIME },
            { TimeZoneMapIANA.HAITI_STANDARD_TIME_US_LOUISIVILE, TimeZoneMapMicrosoft.HAITI_STANDARD_TIME },
            { TimeZoneMapIANA.HAITI_STANDARD_TIME_US_INDIANA_MARENGO, TimeZoneMapMicrosoft.HAITI_STANDARD_TIME },
            { TimeZoneMapIANA.SINGAPORE_STANDARD_TIME_SGT, TimeZoneMapMicrosoft.SINGAPORE_STANDARD_TIME },
            { TimeZoneMapIANA.SINGAPORE_STANDARD_TIME_WIT, TimeZoneMapMicrosoft.SINGAPORE_STANDARD_TIME },
            { TimeZoneMapIANA.SINGAPORE_STANDARD_TIME_NS, TimeZoneMapMicrosoft.SINGAPORE_STANDARD_TIME },
            { TimeZoneMapIANA.SINGAPORE_STANDARD_TIME_BN, TimeZoneMapMicrosoft.SINGAPORE_STANDARD_TIME },
            { TimeZoneMapIANA.SINGAPORE_STANDARD_TIME_KGT, TimeZoneMapMicrosoft.SINGAPORE_STANDARD_TIME },
        };
    }
}
