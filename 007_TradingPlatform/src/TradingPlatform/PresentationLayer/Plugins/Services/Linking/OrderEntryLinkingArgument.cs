/*
 * Carries an order type and order parameters between linked order-entry windows. Update folds a
 * newer argument into this one and keeps any field the newer one leaves null.
 */
#nullable enable

using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking.Models.Arguments;

namespace TradingPlatform.PresentationLayer.Plugins.Services.Linking;

/// <inheritdoc />
public class OrderEntryLinkingArgument : IUpdatableLinkingArgument
{
    public global::TradingPlatform.BusinessLayer.OrderType? OrderType { get; set; }

    public global::System.Collections.Generic.IList<global::TradingPlatform.BusinessLayer.SettingItem>? OrderParameters { get; set; }

    public void Update(object newValue)
    {
        // Values of any other type are ignored, and this argument stays unchanged.
        if (newValue is not OrderEntryLinkingArgument args)
        {
            return;
        }

        if (args.OrderType is not null)
        {
            this.OrderType = args.OrderType;
        }

        if (args.OrderParameters is not null)
        {
            // The first list received is held by reference, not copied. Later lists go through
            // MergeWith on that held list.
            if (OrderParameters is null)
            {
                this.OrderParameters = args.OrderParameters;
            }
            else
            {
                this.OrderParameters.MergeWith(args.OrderParameters);
            }
        }
    }

    public override string ToString()
    {
        // Shows only the parameter count, which is empty when there are no parameters.
        return $"OrderEntry[ OrderType: {OrderType}, OrderParameters: {OrderParameters?.Count}";
    }
}
