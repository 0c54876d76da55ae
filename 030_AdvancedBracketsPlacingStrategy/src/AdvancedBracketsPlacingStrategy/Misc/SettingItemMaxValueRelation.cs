using System.Collections.Generic;

using TradingPlatform.BusinessLayer;

namespace AdvancedBracketsPlacingStrategy.Misc
{
    /// <summary>
    /// Provides functionality to define a dependent setting item that changes its maximum value based on the value of a specified parent setting item.
    /// </summary>
    class SettingItemMaxValueRelation : SettingItemRelation
    {
        #region Constructors
        /// <param name="parentName">The name of the parent setting item that determines the maximum value of the dependent item.</param>
        public SettingItemMaxValueRelation(string parentName) :
            base(new Dictionary<string, IEnumerable<object>> { [parentName] = [], }, null!)
        {
            // The base constructor gets no delegate because the instance method cannot be
            // referenced before construction; it is attached here instead.
            RelationDelegate = RelationHandler;
        }
        #endregion Constructors

        #region Methods
        private bool RelationHandler(SettingItemRelationParameters relationParameters)
        {
            // Any other value or item type leaves the dependent untouched and reports no change.
            if (relationParameters.ChangedItem.Value is not int parent || relationParameters.DependentItem is not SettingItemInteger dependent)
                return false;

            // Keeps the dependent strictly below the parent, never negative: a parent of 10 caps
            // it at 9, a parent of 0 or 1 caps it at 0.
            dependent.Maximum = int.Max(0, parent - 1);
            return true;
        }
        #endregion Methods
    }
}
