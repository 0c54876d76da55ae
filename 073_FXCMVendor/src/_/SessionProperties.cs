/*
 * Takes a snapshot of an fxcore2 session's login rules: its system properties dictionary,
 * permission checker and trading settings provider. Instances come only from Create, which fills
 * all three from the session. Typed GetProperty overloads return a default when a key is missing
 * or its value will not parse. Dispose only drops the references, and after it the getters throw
 * on the null dictionary.
 */
using System;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using StringTables;

namespace 냎
{
    internal class SessionProperties : IDisposable
    {
        internal IDictionary<string, string> SystemProperties 
        { 
            get; 
            private set;
        }

        internal fxcore2.O2GPermissionChecker PermissionChecker 
        { 
            get; 
            private set;
        }

        internal fxcore2.O2GTradingSettingsProvider TradingSettingsProvider 
        { 
            get; 
            private set;
        }

        /// <summary>
        /// Returns the stored string, or defaultValue when the key is absent.
        /// </summary>
        internal string GetProperty(string name, string defaultValue = "") 
        {
            string result;
            if (!SystemProperties.TryGetValue(name, out result))
            {
                result = defaultValue;
            }
            return result;
        }

        /// <summary>
        /// Reads the string form and parses it, so "15" gives 15, while a missing key or text such
        /// as "abc" gives defaultValue.
        /// </summary>
        internal int GetProperty(string name, int defaultValue = 0) {
            int result;
            if (!Int32.TryParse(GetProperty(name, StringTable.냡()), out result))
            {
                result = defaultValue;
            }
            return result;
        }

        /// <summary>
        /// Private so the properties are set only through Create.
        /// </summary>
        private SessionProperties() {}

        internal static SessionProperties Create(fxcore2.O2GSession session) {
            var properties = new SessionProperties();

            var loginRules = session.getLoginRules();
            var readerFactory = session.getResponseReaderFactory();

            // The system properties come in as a server response, and the session's reader factory
            // turns that response into the dictionary.
            var response = loginRules.getSystemPropertiesResponse();
            var reader = readerFactory.createSystemPropertiesReader(response);

            properties.SystemProperties = reader.Properties;
            properties.PermissionChecker = loginRules.getPermissionChecker();
            properties.TradingSettingsProvider = loginRules.getTradingSettingsProvider();
            
            return properties;
        }

        /// <summary>
        /// Does not dispose the fxcore2 objects. It only clears this holder's references to them.
        /// </summary>
        public void Dispose() {
            SystemProperties = null;
            PermissionChecker = null;
            TradingSettingsProvider = null;
        }
    }
}
