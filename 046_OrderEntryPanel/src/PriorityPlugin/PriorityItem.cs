/*
 * Plain data record for one priority entry, holding an id, a display name and a visibility flag,
 * with a parameterless constructor and one that sets all three.
 */
using System.Reflection;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

namespace PriorityPlugin
{
    [Obfuscation(Exclude = true)] // to disable obfuscation for this class
    class PriorityItem
    {
        public string Id { get; set; }
        public string Name { get; set; }
        public bool Visible { get; set; }

        public PriorityItem() { }

        public PriorityItem(string id, string name, bool visible)
        {
            this.Id = id;
            this.Name = name;
            this.Visible = visible;
        }
    }
}
