/*
 * Carries optional inputs for plugin creation: an identifier, window bounds, setting items, a
 * creation type and a string-to-string map. Each property is a plain get and set over its own
 * private field, with no checks.
 */
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// Passes additional information into CreatePlugin function(s) to create new windows or configure predefined ones.
    /// </summary>
    public class CreatePluginInitialInfo
    {
        private string _id;
        /// <summary>
        /// Bounds reads Rectangle.Empty until something assigns it.
        /// </summary>
        private Rectangle _rect = Rectangle.Empty;
        /// <summary>
        /// Settings and GuidMaps stay null until assigned, so readers must handle null.
        /// </summary>
        private IList<SettingItem> _settings;
        /// <summary>
        /// Left unset, this holds the enum's default value.
        /// </summary>
        private PluginCreationType _pluginCreationType;
        private Dictionary<string, string> GuidMaps_;

        public string ID
        {
            get { return _id; }
            set { _id = value; }
        }

        public Rectangle Bounds
        {
            get { return _rect; }
            set { _rect = value; }
        }

        public IList<SettingItem> Settings
        {
            get { return _settings; }
            set { _settings = value; }
        }

        public PluginCreationType PluginCreationType
        {
            get { return _pluginCreationType; }
            set { _pluginCreationType = value; }
        }

        public Dictionary<string, string> GuidMaps
        {
            get { return GuidMaps_; }
            set { GuidMaps_ = value; }
        }
    }
}
