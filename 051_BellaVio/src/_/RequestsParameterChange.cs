/*
 * Turns a 낭냝 order into the PARAM_UPDATES list of a strategy change request, with one ParamUpdate
 * per field the order actually carries. Both classes extend the list returned by
 * StrategyChangeRequest. The base constructor calls BuildParamUpdates before either subclass
 * constructor body runs, so these overrides rely only on the order argument.
 * SubOrderParameterChangeRequest addresses one sub-order by index, while
 * OrderParameterChangeRequest addresses the whole order plus its first stop-loss and first
 * take-profit.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using 낭;

namespace 넌
{
    internal class SubOrderParameterChangeRequest : StrategyChangeRequest
    {
        public SubOrderParameterChangeRequest(낭냝 order) : base(order)
        {
        }

        /// <summary>
        /// Each ParamId is a two-part path. The first part puts SubOrderIndex between the strings
        /// from a.v.낭냐() and a.v.낭냝(), so index 2 gives that prefix, then 2, then that suffix. The
        /// second part names the field.
        /// </summary>
        protected override IList<ParamUpdate> BuildParamUpdates(낭냝 order)
        {
            // The base returns a List created from an empty collection expression, so it is
            // mutable and entries can be added here.
            var list = base.BuildParamUpdates(order);

            // Null fields are skipped, so an order with only Price set produces a single update.
            // The checks run in a fixed sequence, which sets the order of the updates in the list.
            if (order.Price is not null)
            {
                list.Add(new ParamUpdate
                {
                    ParamId = [$"{a.v.낭냐()}{order.SubOrderIndex}{a.v.낭냝()}", a.v.낭낡()],
                    Value = RequestNumberFormat.Format(order.Price.Value)
                });
            }

            if (order.TrailOffset is not null)
            {
                list.Add(new ParamUpdate
                {
                    ParamId = [$"{a.v.낭냐()}{order.SubOrderIndex}{a.v.낭냝()}", a.v.낼()],
                    Value = RequestNumberFormat.Format(order.TrailOffset.Value)
                });
            }

            if (order.TriggerPrice is not null)
            {
                list.Add(new ParamUpdate
                {
                    ParamId = [$"{a.v.낭냐()}{order.SubOrderIndex}{a.v.낭냝()}", a.v.낭낲()],
                    Value = RequestNumberFormat.Format(order.TriggerPrice.Value)
                });
            }

            if (order.Duration is not null)
            {
                // Enum fields are converted with EnumExtensions.GetEnumMember, while numeric
                // fields go through RequestNumberFormat.Format.
                list.Add(new ParamUpdate
                {
                    ParamId = [$"{a.v.낭냐()}{order.SubOrderIndex}{a.v.낭냝()}", a.v.낭낕()],
                    Value = EnumExtensions.GetEnumMember(order.Duration.Value)
                });
            }

            if (order.OrderType is not null)
            {
                list.Add(new ParamUpdate
                {
                    ParamId = [$"{a.v.낭냐()}{order.SubOrderIndex}{a.v.낭냝()}", a.v.낭낢()],
                    Value = EnumExtensions.GetEnumMember(order.OrderType.Value)
                });
            }

            if (order.Quantity is not null)
            {
                list.Add(new ParamUpdate
                {
                    ParamId = [$"{a.v.낭냐()}{order.SubOrderIndex}{a.v.낭냝()}", a.v.낭낶()],
                    Value = RequestNumberFormat.Format(order.Quantity.Value)
                });
            }

            return list;
        }
    }

    internal class OrderParameterChangeRequest : StrategyChangeRequest
    {
        public OrderParameterChangeRequest(낭냝 order) : base(order)
        {
        }

        protected override IList<ParamUpdate> BuildParamUpdates(낭냝 order)
        {
            var list = base.BuildParamUpdates(order);

            // Unlike the sub-order version, the first path part here is the fixed value from
            // a.v.낭났(), and TrailOffset is not sent.
            if (order.Price is not null)
            {
                list.Add(new ParamUpdate
                {
                    ParamId = [a.v.낭났(), a.v.낭낡()],
                    Value = RequestNumberFormat.Format(order.Price.Value)
                });
            }

            if (order.TriggerPrice is not null)
            {
                list.Add(new ParamUpdate
                {
                    ParamId = [a.v.낭났(), a.v.낭낲()],
                    Value = RequestNumberFormat.Format(order.TriggerPrice.Value)
                });
            }

            if (order.Duration is not null)
            {
                list.Add(new ParamUpdate
                {
                    ParamId = [a.v.낭났(), a.v.낭낕()],
                    Value = EnumExtensions.GetEnumMember(order.Duration.Value)
                });
            }

            if (order.OrderType is not null)
            {
                list.Add(new ParamUpdate
                {
                    ParamId = [a.v.낭났(), a.v.낭낢()],
                    Value = EnumExtensions.GetEnumMember(order.OrderType.Value)
                });
            }

            if (order.Quantity is not null)
            {
                list.Add(new ParamUpdate
                {
                    ParamId = [a.v.낭났(), a.v.낭낶()],
                    Value = RequestNumberFormat.Format(order.Quantity.Value)
                });
            }

            // Only the first stop-loss entry and the first take-profit entry are sent, both under
            // a.v.낭낾(). Any further entries in those lists are not included.
            if (order.StopLoss.Count > 0)
            {
                list.Add(new ParamUpdate
                {
                    ParamId = [a.v.낭낾(), a.v.낭낓()],
                    Value = RequestNumberFormat.Format(order.StopLoss[0].PriceOffset.Value)
                });
            }

            if (order.TakeProfit.Count > 0)
            {
                list.Add(new ParamUpdate
                {
                    ParamId = [a.v.낭낾(), a.v.낭낻()],
                    Value = RequestNumberFormat.Format(order.TakeProfit[0].PriceOffset.Value)
                });
            }

            return list;
        }
    }
}
