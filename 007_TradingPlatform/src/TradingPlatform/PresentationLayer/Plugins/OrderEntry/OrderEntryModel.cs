/*
 * Holds the state of an order entry form, made of order request parameters plus optional brackets
 * and placing strategy parameters, and moves it through one settings list. Each part's own
 * Settings getter writes its nested group, and the setter reads a group back by building a new
 * part and assigning its Settings.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Plugins.OrderEntry
{
    public partial class OrderEntryModel : ICustomizable
    {
        public OrderRequestParameters OrderParameters { get; set; }
        public OrderEntryBracketsParameters BracketsParameters { get; set; }
        public OrderEntryPlacingStrategyParameters PlacingStrategyParameters { get; set; }

        public OrderEntryModel()
        {
        }

        /// <summary>
        /// Copies through a Settings round trip, so the new model holds a clone of the origin's
        /// order parameters and newly built nested parameter objects; the origin must have non-null
        /// OrderParameters.
        /// </summary>
        public OrderEntryModel(OrderEntryModel origin)
        {
            Settings = origin.Settings;
        }

        public IList<SettingItem> Settings
        {
            get
            {
                var list = new List<SettingItem>()
                    {
                        new SettingItemOrderRequestParameters(OrderParameterSettingName, OrderParameters.Clone() as OrderRequestParameters),
                    };

                if (BracketsParameters != null)
                {
                    list.Add(new SettingItemGroup(BracketsParameterSettingName, BracketsParameters.Settings));
                }

                if (PlacingStrategyParameters != null)
                {
                    list.Add(new SettingItemGroup(PlacingStrategySettingName, PlacingStrategyParameters.Settings));
                }

                return list;

            }
            set
            {
                // The current value is passed as the default, which is null during the copy
                // constructor, and a null result falls back to new PlaceOrderRequestParameters, so
                // OrderParameters is never left null here.
                OrderParameters = value.GetValueOrDefault(OrderParameters, OrderParameterSettingName)
                    ?? new PlaceOrderRequestParameters();

                if (value.TryGetValue(BracketsParameterSettingName, out IList<SettingItem> bracketsParametersSettings))
                {
                    BracketsParameters = new OrderEntryBracketsParameters
                    {
                        Settings = bracketsParametersSettings
                    };
                }
                if (value.TryGetValue(PlacingStrategySettingName, out IList<SettingItem> placingStrategyParametersSettings))
                {
                    PlacingStrategyParameters = new OrderEntryPlacingStrategyParameters
                    {
                        Settings = placingStrategyParametersSettings
                    };
                }
            }
        }
    }
}
