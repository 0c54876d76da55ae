/*
 * This attribute stores a name, a visual name and a group for a theme color. All three strings are
 * set once in the constructor and exposed through read-only properties, and none of them is
 * checked for null or empty.
 */
using System;

namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// Defines the description of the theme color.
    /// </summary>
    public class ThemeColorDescriptionAttribute : Attribute
    {
        public string Name => _name;
        public string VisualName => _visualName;
        public string Group => _group;

        private readonly string _name;
        private readonly string _visualName;
        private readonly string _group;

        public ThemeColorDescriptionAttribute(string name, string visualName, string group)
        {
            _name       = name;
            _visualName = visualName;
            _group      = group;
        }
    }
}
