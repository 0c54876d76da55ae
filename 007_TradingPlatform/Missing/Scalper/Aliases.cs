// Joins: names the scalper files use for classes the repository holds under other names.
// The position-info renderer's order-count tiles (PositionInfoItem_orders) are src/_'s PositionOrdersCountItem.
global using PositionInfoItem_orders = 난.PositionOrdersCountItem;
