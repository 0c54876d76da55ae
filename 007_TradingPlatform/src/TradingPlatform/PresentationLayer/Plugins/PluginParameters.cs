/*
 * Holds named plugin parameters as a string-keyed dictionary of objects, together with key
 * constants and helpers for chained writes and typed reads. Add overwrites through the indexer
 * instead of throwing on a duplicate key, and the reads return null or false instead of throwing
 * when a key is missing.
 */
namespace TradingPlatform.PresentationLayer.Plugins
{
    using System.Collections.Generic;

    public partial class PluginParameters : Dictionary<string, object>
    {
        public const string PARAMETER = "PARAMETER";
        public const string PARAMETER2 = "PARAMETER2";
        public const string PARAMETER3 = "PARAMETER3";
        public const string PARAMETER4 = "PARAMETER4";
        public const string PARAMETERS_LIST = "PARAMETERS_LIST";
        public const string POSITION = "POSITION";
        public const string SIZE = "SIZE";
        public const string CALLBACK = "CALLBACK";
        public const string TITLE = "TITLE";
        public const string TEXT = "TEXT";
        public const string IMAGE_PATH = "IMAGE_PATH";
        public const string SYMBOL = "SYMBOL";
        public const string ACCOUNT = "ACCOUNT";
        public const string ICUSTOMIZABLE = "ICUSTOMIZABLE";
        public const string UPDATE_ACTION = "UPDATE_ACTION";
        public const string OWNER_PLUGIN = "OWNER_PLUGIN";
        public const string WINDOW_POSITION_TYPE = "WINDOW_POSITION_TYPE";
        public const string IPLUGIN_INFO_BASE = "IPLUGIN_INFO_BASE";
        public const string LIMIT_MIN_Y = "LIMIT_MIN_Y";
        public const string ORDER_PARAMETERS = "OrderRequestParameters";
        public const string DUPLICATE_PARAMETER = "DUPLICATE_PARAMETER";
        public const string CONFIRMATION = "CONFIRMATION";
        public const string COMMAND = "COMMAND";

        public NativeWindowDefaultPositionType WindowDefaultPositionType
        {
            // Falls back to Manual when the key is absent, and the setter goes through Add, so it
            // replaces any earlier value.
            get => this.GetValue(Const.WINDOW_POSITION_TYPE, NativeWindowDefaultPositionType.Manual);
            set => this.Add(Const.WINDOW_POSITION_TYPE, value);
        }

        public PluginParameters()
        {
        }

        public PluginParameters(string name, object value)
        {
            this[name] = value;
        }

        /// <summary>
        /// Hides the dictionary's own Add and returns this so calls can be chained, as in new
        /// PluginParameters().Add(TITLE, t).Add(TEXT, x).
        /// </summary>
        public PluginParameters Add(string name, object value)
        {
            this[name] = value;

            return this;
        }

        public object GetParam(string name)
        {
            // A missing key and a key stored with null both return null; use TryGetValue to tell
            // them apart.
            if (this.TryGetValue(name, out object obj))
            {
                return obj;
            }

            return null;
        }

        public bool TryGetValue<TValue>(string name, out TValue value)
        {
            value = default(TValue);
            if (!base.TryGetValue(name, out object obj))
            {
                return false;
            }

            bool result = false;

            // A failing cast is swallowed and reported as false, with value left at default. For
            // example, a boxed int 5 read as long fails and gives 0, and a stored null read as int
            // fails, while null read as a reference type succeeds.
            try
            {
                value = (TValue) obj;
                result = true;
            }
            catch
            {
            }

            return result;
        }
    }
}
