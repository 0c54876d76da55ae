/*
 * Static helpers that append extra order-setting items to a settings list: a comment flag, an
 * order-price flag, an as-maker text item, an order-type selector, and leverage and margin-mode
 * selectors. Items find each other by the name constants, so the relation on the order-type
 * selector and the visibility rule on the comment item both depend on those names. When the
 * relation fires, UpdateOrderTypeSelectorItems rebuilds the selector's options or hides it,
 * depending on which named item changed. The option lists are rebuilt on each call rather than
 * shared.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;

namespace HuobiGlobalFullVendor.API
{
    class HuobiGlobalVendorState
    {
        /// <summary>
        /// These names are item keys and also the case labels in UpdateOrderTypeSelectorItems, so
        /// renaming one breaks the relation. Comment is a literal string, and the rest use nameof,
        /// so each value equals its identifier.
        /// </summary>
        internal const string Comment = "Comment";
        internal const string OrderPriceType = nameof(OrderPriceType);
        internal const string AsMaker = nameof(AsMaker);
        internal const string Leverage = nameof(Leverage);
        internal const string MarginMode = nameof(MarginMode);

        /// <summary>
        /// The checkbox's visibility is tied to the OrderPriceType item with the value false.
        /// </summary>
        internal static void AddCommentTo(IList<SettingItem> collection, bool value = false, int row = 0)
        {
            collection.Add(new SettingItemBoolean(Comment, value, row)
            {
                Text = loc._(Comment),
                Relation = new SettingItemRelationVisibility(OrderPriceType, false)
            });
        }

        internal static void AddOrderPriceTypeTo(IList<SettingItem> collection, bool value = false, int row = 0)
        {
            collection.Add(new SettingItemBoolean(OrderPriceType, value, row)
            {
                Text = loc._("Order price")
            });
        }

        internal static void AddAsMakerTo(IList<SettingItem> collection, string value, int row = 0)
        {
            collection.Add(new SettingItemString(AsMaker, value, row)
            {
                Text = loc._(AsMaker)
            });
        }

        /// <summary>
        /// The selector is named "OrderTypeItem", which UpdateOrderTypeSelectorItems checks for.
        /// Its starting choice is orderType cast to int, among options 0 to 3. Only when value is
        /// true does it get a relation on Comment and OrderPriceType, so with false those changes
        /// never reach the callback.
        /// </summary>
        internal static void AddOrderTypeTo(IList<SettingItem> collection, bool value = false, HoubiGlobalDirevativePlaceOrderPriceType orderType = HoubiGlobalDirevativePlaceOrderPriceType.OrderPrice, int row = 0)
        {
            var item = new SettingItemSelectorLocalized("OrderTypeItem", new SelectItem("Value", (int)orderType), CreateOrderTypeSelectItems(), row)
            {
                Text = loc._("OrderTypeItem")
            };

            if (value)
            {
                item.Relation = new SettingItemRelation(new Dictionary<string, IEnumerable<object>>
                    {
                        { Comment, new List<object> { true } },
                        { OrderPriceType, new List<object> { true } },
                    }, UpdateOrderTypeSelectorItems)
                {
                    MultipleRelationCondition = default
                };
            }

            collection.Add(item);
        }

        /// <summary>
        /// Each rate becomes an option with the same text and value, so [5, 10, 20] gives "5", "10"
        /// and "20", and the selection starts at LeverageRate. A null AvailableLeverageRates makes
        /// Select throw ArgumentNullException.
        /// </summary>
        internal static void AddLeverageTo(HuobiGlobalDirectionMode currentMode, IList<SettingItem> collection, int row = 0)
        {
            collection.Add(new SettingItemSelectorLocalized(Leverage, new SelectItem("Value", currentMode.LeverageRate), currentMode.AvailableLeverageRates.Select(t => new SelectItem(t.ToString(), t)).ToList(), row)
            {
                Text = loc._(Leverage)
            });
        }

        /// <summary>
        /// Two options, 0 and 1, with the starting choice taken from marginMode cast to int.
        /// </summary>
        internal static void AddMarginModeTo(IList<SettingItem> collection, HoubiGlobalDirevativeUsdtSwapMarginMode marginMode = HoubiGlobalDirevativeUsdtSwapMarginMode.Isolated, int row = 0)
        {
            var selectItems = new List<SelectItem>
            {
                new SelectItem(loc._(HuobiGlobalVendorState.MarginMode), 0),
                new SelectItem(loc._(HuobiGlobalVendorState.MarginMode+ "2"), 1)
            };
            collection.Add(new SettingItemSelectorLocalized(MarginMode, new SelectItem("Value", (int)marginMode), selectItems, row)
            {
                Text = loc._(HuobiGlobalVendorState.Leverage)
            });
        }

        /// <summary>
        /// Returns true only after changing the "OrderTypeItem" selector; any other dependent item
        /// or changed name leaves it untouched.
        /// </summary>
        private static bool UpdateOrderTypeSelectorItems(SettingItemRelationParameters data)
        {
            bool hasChanges = false;

            if (data.DependentItem.Name == "OrderTypeItem")
            {
                if (data.DependentItem is SettingItemSelectorLocalized si)
                {
                    switch (data.ChangedItem.Name)
                    {
                        case Comment:
                            // A new list is built on each call, so checking Comment again does not
                            // add a second option 4.
                            var source = CreateOrderTypeSelectItems();
                            // With Comment checked the list grows to five options, adding value 4.
                            // When it is unchecked and 4 was selected, the choice resets to
                            // source[0], value 0, so the selection is never an option that is no
                            // longer listed.
                            if (data.ChangedItem?.Value is bool isComment && isComment)
                                source.Add(new SelectItem("Opponent", 4));
                            else if (si.Value is SelectItem @select && @select.Value.Equals(4))
                                si.Value = source[0];
                            si.Items = source;
                            hasChanges = true;
                            break;
                        case OrderPriceType:
                            // OrderPriceType true hides the selector; false or any non-bool value
                            // shows it.
                            data.DependentItem.Visible = !(data.ChangedItem.Value is bool isPriceType && isPriceType);
                            hasChanges = true;
                            break;
                        default:
                            break;
                    }
                }
            }

            return hasChanges;
        }

        /// <summary>
        /// Refills the leverage selector when MarginMode changes: 0 takes the cross rates and
        /// CrossLeverageRate, and 1 takes AvailableLeverageRates and LeverageRate. Any other value
        /// leaves the list empty.
        /// </summary>
        private static bool UpdateLeverage(SettingItemRelationParameters data, HuobiSwapUsdtSymbol mode)
        {
            bool hasChanges = false;

            if (data.ChangedItem.Name == MarginMode)
            {
                if (data.ChangedItem is SettingItemSelectorLocalized current)
                {
                    if (current.Value is SelectItem si && si.Value is int intValue)
                    {
                        if (data.DependentItem is SettingItemSelectorLocalized item)
                        {
                            var collection = new int[0];
                            int valueToSelect = 0;
                            if (intValue.Equals(0))
                            {
                                collection = mode.AvailableCrossLeverageRates.ToArray();
                                valueToSelect = mode.CrossLeverageRate;
                            }
                            else if (intValue.Equals(1))
                            {
                                collection = mode.AvailableLeverageRates.ToArray();
                                valueToSelect = mode.LeverageRate;
                            }

                            item.Items = collection.Select(t => new SelectItem(t.ToString(), t)).ToList();
                            // Falls back to the first rate if the stored one is not listed: with
                            // rates [1, 5, 10] and stored 3, it selects 1. With no rates, Value
                            // becomes null.
                            item.Value = item.Items.FirstOrDefault(t => t.Value.Equals(valueToSelect)) ?? item.Items.FirstOrDefault();
                            hasChanges = true;
                        }
                    }
                }
            }

            return hasChanges;
        }

        /// <summary>
        /// Values 0 to 3 only; value 4 is added only by UpdateOrderTypeSelectorItems.
        /// </summary>
        private static List<SelectItem> CreateOrderTypeSelectItems()
        {
            return new List<SelectItem>
            {
                new SelectItem(loc._("Opponent"), 0),
                new SelectItem(loc._("Inside"), 1),
                new SelectItem(loc._("Outside"), 2),
                new SelectItem(loc._("Limit"), 3)
            };
        }

        /// <summary>
        /// Builds the same selector as AddLeverageTo from an explicit value and array, but returns
        /// it instead of adding it to a collection.
        /// </summary>
        private static SettingItem CreateLeverageItem(int currentValue, int[] collection, int row = 0)
        {
            return new SettingItemSelectorLocalized(Leverage, new SelectItem("Value", currentValue), collection.Select(t => new SelectItem(t.ToString(), t)).ToList(), row)
            {
                Text = loc._(Leverage)
            };
        }
    }
}
