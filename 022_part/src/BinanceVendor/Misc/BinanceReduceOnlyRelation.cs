namespace BinanceVendor.Misc
{
    using System.Collections.Generic;
    using System.Linq;
    using TradingPlatform.BusinessLayer;

    /// <summary>
    /// Setting item relation that keeps a radio setting and a boolean setting in sync.
    /// </summary>
    /// <remarks>When the radio setting has the value 2, the boolean setting is set to true, otherwise to false.
    /// Conversely, when the boolean setting is true, the radio setting is set to 2, otherwise to 1.</remarks>
    public class BinanceReduceOnlyRelation : SettingItemRelation
    {
        /// <summary>
        /// Declares the allowed values that link the radio item (1 or 2) and the boolean item; the
        /// mapping is set in OnRelationChanged.
        /// </summary>
        public BinanceReduceOnlyRelation() : base(new Dictionary<string, IEnumerable<object>>
        {
            [a.co.낒났()] = [1, 2],
            [a.co.낒낵()] = [true, false],
        }, null)
        {
            this.RelationDelegate = this.OnRelationChanged;
        }

        /// <summary>
        /// Returns true only when it changed the dependent item; returning false on equal values
        /// stops the two items from updating each other forever.
        /// </summary>
        private bool OnRelationChanged(SettingItemRelationParameters parameters)
        {
            if (parameters.ChangedItem is SettingItemRadioLocalized changedItem && parameters.DependentItem is SettingItemBoolean dependentItemInt)
            {
                // Radio value 2 maps to true and any other value to false.
                var value = changedItem.GetValue<int>() == 2;

                if (object.Equals(dependentItemInt.Value, value))
                {
                    return false;
                }
                dependentItemInt.Value = value;
                return true;
            }

            if (parameters.ChangedItem is SettingItemBoolean changedItemBool && parameters.DependentItem is SettingItemRadioLocalized dependentItem)
            {
                var value = changedItemBool.GetValue<bool>() ? 2 : 1;
                // If no radio item has the mapped value, selectItem is null and the radio is set
                // to null.
                var selectItem = dependentItem.Items.FirstOrDefault(x => x.Value.CompareTo(value) == 0);

                if (object.Equals(dependentItem.Value, selectItem))
                {
                    return false;
                }
                dependentItem.Value = selectItem;
                return true;
            }

            return false;
        }
    }
}
