/*
 * Pairs a comparison type with a ConditionObject value and saves or loads both as settings. The
 * getter builds a fresh two-item list, which subclasses extend. The setter reads the items back by
 * key and refreshes the parsed values.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace TradingPlatform.PresentationLayer.Renderers.Table
{
    public class ConditionBase : ICloneable, ICustomizable
    {
        public ConditionObject ConditionObject = new ConditionObject();

        public TableConditionType type;

        public virtual IList<SettingItem> Settings
        {
            get
            {
                return new List<SettingItem>()
                {
                    new SettingItemInteger(Strings.Type, (int)this.type),
                    new SettingItemString(Strings.Value, this.ConditionObject.value),
                };
            }
            set
            {
                var settingHolder = new SettingsHolder(value);

                this.type = (TableConditionType)settingHolder[Strings.Type].Value;
                this.ConditionObject.value = settingHolder[Strings.Value].Value.ToString();
                // Re-parses the new text so the numeric and date forms match it; the text is also
                // lowercased there.
                this.ConditionObject.UpdateValues();
            }
        }

        public virtual object Clone()
        {
            return null;
        }
    }
}
