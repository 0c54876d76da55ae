using System.Linq;
using System.Threading;
using com.prideren.rapi;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using WeltenoVendor.OrderTypes;
using WeltenoVendor.RulesProviders;

namespace WeltenoVendor.Tests;

public class WeltenoOrderTypesTests
{
    // The order form of a limit-if-touched order: the user picks its extra settings, and the vendor turns them into
    // the R|API order parameters.
    [Fact]
    public void TouchedOrderSettingsBecomeOrderParams()
    {
        var type = new WeltenoLimitIfTouchedOrderType(TimeInForce.Day);
        var request = new PlaceOrderRequestParameters { Quantity = 1, Price = 10, TriggerPrice = 9 };
        var settings = type.GetOrderSettings(request, new FormatSettings());
        Assert.Contains(settings, s => s.Name == "Price");

        ((SettingItemSelectorLocalized)settings.GetItemByPath("TriggerCmpOperator")).Value = 3u;
        ((SettingItemSelectorLocalized)settings.GetItemByPath("TriggerPriceId")).Value = Constants.PRICE_ID_BEST_BID;
        settings.GetItemByPath("ToMarketOnReject").Value = true;
        settings.GetItemByPath(OrderSettingForWeltenoCancelAfter.SETTING_ITEM_NAME_CANCELLING_TYPE).Value = 1;
        settings.GetItemByPath("CancelAfter").Value = 30;
        request.AdditionalParameters = settings;

        var orderParams = new OrderParams();
        OrderSettingForWeltenoTouchOrderTypes.FillTouchedOrderParameters(request, orderParams, new RefDataInfo { Exchange = "CME", Symbol = "ESZ6" });
        OrderSettingForWeltenoConvertToMarket.FillTouchedOrderParameters(request, orderParams);
        OrderSettingForWeltenoCancelAfter.FillTouchedOrderParameters(request, orderParams);

        Assert.Equal(("CME", "ESZ6"), (orderParams.TriggerExchange, orderParams.TriggerSymbol));
        Assert.Equal(CmpOperator.GreaterThan, orderParams.TriggerCmpOperator);
        Assert.Equal(Constants.PRICE_ID_BEST_BID, orderParams.TriggerPriceId);
        Assert.Equal("yes", orderParams.ToMarketOnReject);
        Assert.True(orderParams.CancelAfterFlag);
        Assert.False(orderParams.CancelSsboeFlag);
        Assert.Equal(30, orderParams.CancelAfter);
    }

    [Fact]
    public void CancelAtSendsUnixSeconds()
    {
        var settings = OrderSettingForWeltenoCancelAfter.GetOrderSettings();
        settings.GetItemByPath(OrderSettingForWeltenoCancelAfter.SETTING_ITEM_NAME_CANCELLING_TYPE).Value = 2;
        var at = new DateTime(2026, 12, 19, 15, 0, 0, DateTimeKind.Utc);
        settings.GetItemByPath(OrderSettingForWeltenoCancelAfter.SETTING_ITEM_NAME_CANCEL_AT_TIME).Value = at;
        var request = new PlaceOrderRequestParameters { AdditionalParameters = settings };

        var orderParams = new OrderParams();
        OrderSettingForWeltenoCancelAfter.FillTouchedOrderParameters(request, orderParams);

        Assert.True(orderParams.CancelSsboeFlag && orderParams.CancelUsecsFlag && !orderParams.CancelAfterFlag);
        Assert.Equal((int)new DateTimeOffset(at).ToUnixTimeSeconds(), orderParams.CancelSsboe);
    }

    // Two brackets at the same price are refused; the base check (a missing trigger price) comes first.
    [Fact]
    public void BracketsAtOnePriceAreRefused()
    {
        var type = new WeltenoMarketIfTouchedOrderType(TimeInForce.Day);
        var request = new PlaceOrderRequestParameters { Quantity = 1, TriggerPrice = 9 };
        request.TakeProfitItems.Add(SlTpHolder.CreateTP(12));
        Assert.Equal(ValidateState.Success, type.ValidateOrderRequestParameters(request).State);

        request.TakeProfitItems.Add(SlTpHolder.CreateTP(12));
        Assert.Equal(ValidateState.Error, type.ValidateOrderRequestParameters(request).State);

        request.TriggerPrice = double.NaN;
        Assert.Equal("Trigger price is not set", type.ValidateOrderRequestParameters(request).Reason);
    }

    [Fact]
    public void RulesFollowAggregationAndBrokerPackages()
    {
        var general = new GeneralWeltenoRulesProvider { AggregatedLevel2 = true };
        Assert.Equal(true, general.GetRules(CancellationToken.None).Single(r => r.Name == "LEVEL2_IS_AGGREGATED").Value);

        // A broker's feature packages are licence rules: the licence stand-in refuses them, so they read false.
        var broker = new LorbeZaWeltenoRulesProvider().GetRules(CancellationToken.None);
        Assert.Contains(broker, r => r.Name == "VOLUMEANALYSIS_PACKAGE" && r is LicenceMessageRule && Equals(r.Value, false));
        Assert.Equal(false, broker.Single(r => r.Name == "LEVEL2_IS_AGGREGATED").Value);
    }
}
