/*
 * String keys for the multiple order entry screen, grouped by blank lines into: showing and
 * toggling, submitting and editing orders, managing groups, sides, changing values, selection, and
 * two state keys.
 */
namespace OrderEntryPanel.Models.Binding;

/// <summary>
/// Internal, so only code in the same assembly can use these keys.
/// </summary>
internal static class MultipleOrderEntryBinding
{
    public const string SHOW_OE = "showOe";
    public const string TOGGLE_OE_COMMAND = "toggleOeCommand";

    public const string SUBMIT_COMMAND = "submitCommand";
    public const string SUBMIT_AS_OCO_COMMAND = "submitAsOcoCommand";
    public const string MODIFY_ORDER_COMMAND = "modifyOrderCommand";
    public const string REMOVE_ORDER_COMMAND = "removeOrderCommand";

    public const string CREATE_GROUP_COMMAND = "createGroupCommand";
    public const string EXCLUDE_FROM_GROUP_COMMAND = "excludeFromGroupCommand";
    public const string MOVE_TO_GROUP_COMMAND = "moveToGroupCommand";
    public const string RENAME_GROUP_COMMAND = "renameGroupCommand";
    public const string UNGROUP_COMMAND = "ungroupCommand";
    public const string REMOVE_GROUP_COMMAND = "removeGroupCommand";

    public const string CHANGE_SIDE_COMMAND = "changeSideCommand";
    public const string REVERSE_SIDE_COMMAND = "reverseSideCommand";

    /// <summary>
    /// The value is spelled changeQuatityCommand, so any key typed by hand must copy it letter for
    /// letter.
    /// </summary>
    public const string CHANGE_QUANTITY_COMMAND = "changeQuatityCommand";
    public const string CHANGE_PRICE_COMMAND = "changePriceCommand";
    public const string CHANGE_TRIGGER_PRICE_COMMAND = "changeTriggerPriceCommand";
    public const string CHANGE_TIME_IN_FORCE_COMMAND = "changeTimeInForceCommand";

    public const string SELECT_ITEM_COMMAND = "selectItemCommand";
    public const string SELECT_GROUP_COMMAND = "selectGroupCommand";

    public const string MODIFYING_ORDER = "modifyingOrder";
    /// <summary>
    /// The value is the singular selectedSavedOrder even though the constant name is plural, so a
    /// key typed by hand must follow the value.
    /// </summary>
    public const string SELECTED_SAVED_ORDERS = "selectedSavedOrder";
}
