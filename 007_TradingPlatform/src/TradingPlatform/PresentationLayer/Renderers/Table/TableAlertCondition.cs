/*
 * Adds two column indexes and two offsets to the base type and value, and saves them as four extra
 * integer settings. The parameterless constructor draws a process-wide ID with
 * Interlocked.Increment, starting at 1. The full constructor, which Clone uses, copies every
 * settings field and parses the value at once.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace TradingPlatform.PresentationLayer.Renderers.Table
{
    public class TableAlertCondition : ConditionBase
    {
        private int id;

        public int ID
        {
            get { return this.id; }
            private set { this.id = value; }
        }

        private static int idCounter;

        /// <summary>
        /// -1 is the field default; the parameterless constructor changes ColumnIndex to 0 but
        /// leaves Column2Index at -1.
        /// </summary>
        public int ColumnIndex = -1;

        public int Offset;

        public int Column2Index = -1;

        public int Offset2;

        public TableAlertCondition()
        {
            this.ColumnIndex = 0;
            this.type = TableConditionType.Contain;
            this.ConditionObject.value = Strings.All;
            this.ID = Interlocked.Increment(ref idCounter);
        }

        public TableAlertCondition(int ColumnIndex, TableConditionType Type, string Value, int offset = 0, int column2Index = -1, int offset2 = 0)
        {
            this.ColumnIndex = ColumnIndex;
            this.Column2Index = column2Index;
            this.Offset = offset;
            this.Offset2 = offset2;
            this.type = Type;
            this.ConditionObject.value = Value;
            this.ConditionObject.UpdateValues();
        }

        public override IList<SettingItem> Settings
        {
            get
            {
                // The base getter returns a new list, so adding to it here changes no shared
                // state; the base items come first.
                var settings = base.Settings;
                settings.Add(new SettingItemInteger(Strings.Column, this.ColumnIndex));
                settings.Add(new SettingItemInteger(Strings.Offset, this.Offset));
                settings.Add(new SettingItemInteger(Strings.Column2, this.Column2Index));
                settings.Add(new SettingItemInteger(Strings.Offset2, this.Offset2));
                return settings;
            }
            set
            {
                // The base part is loaded first; each of the four items below must hold a boxed
                // int, or the unboxing cast throws.
                base.Settings = value;
                var settingHolder = new SettingsHolder(value);

                this.ColumnIndex = (int)settingHolder[Strings.Column].Value;
                this.Offset = (int)settingHolder[Strings.Offset].Value;
                this.Column2Index = (int)settingHolder[Strings.Column2].Value;
                this.Offset2 = (int)settingHolder[Strings.Offset2].Value;
            }
        }

        public override object Clone()
        {
            return new TableAlertCondition(this.ColumnIndex, this.type, this.ConditionObject.value, this.Offset, this.Column2Index, this.Offset2);
        }
    }
}
