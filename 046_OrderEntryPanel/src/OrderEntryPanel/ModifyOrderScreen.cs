/*
 * Opens a screen for changing an existing order. When it gets a "PARAMETER" argument holding an
 * IOrder, it stores the order on the view model. It then builds the populate model from that
 * order: the remaining quantity, converted by lot size when the symbol type is not shown in lots,
 * and the order's stop-loss and take-profit items as bracket settings. Without that argument it
 * starts from empty ModifyOrderRequestParameters. Initialize hands the window to the view model
 * and the plugin folder to the view.
 */
using System.Drawing;
using OrderEntryPanel.Business;
using OrderEntryPanel.Configuration;
using OrderEntryPanel.ViewModels;
using OrderEntryPanel.ViewModels.ModifyScreens;
using OrderEntryPanel.Views;
using OrderEntryPanel.Views.ModifyScreens;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking;
using TradingPlatform.PresentationLayer.Plugins.Trading;
using OrderEntryModel = TradingPlatform.PresentationLayer.Plugins.OrderEntry.OrderEntryModel;
using OrderEntryBracketsParameters = TradingPlatform.PresentationLayer.Plugins.OrderEntry.OrderEntryBracketsParameters;
using BracketsSettings = TradingPlatform.PresentationLayer.Plugins.OrderEntry.BracketsSettings;

namespace OrderEntryPanel;

public class ModifyOrderScreen : OrderEntry<ModifyOrderViewModel, ModifyOrderScreenView>
{
    public static PluginInfo GetInfo() =>
        new()
        {
            Name = nameof(ModifyOrderScreen),
            FolderName = "OrderEntryPanel",
            Title = loc.key("Modify order"),
            TemplateName = "layoutModifyOrder.html",
            WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
            {
                HeaderVisible = true, WindowDefaultPositionType = NativeWindowDefaultPositionType.WindowsCenter,
            },
        };

    public override Size DefaultSize => new(339, 816);

    public override void Initialize()
    {
        // The base initializes first, then the Window and View used below are read.
        base.Initialize();
        ViewModel.Window = Window;
        View.PluginFolder = PluginInfo.FolderName;
    }

    private protected override OrderEntryModel GetModelForPopulate(PluginParameters? args = null)
    {
        // Null args, or args without an IOrder under "PARAMETER", give a model with blank modify
        // parameters and no brackets.
        if (args == null || !args.TryGetValue<IOrder>("PARAMETER", out var order))
        {
            return new OrderEntryModel() { OrderParameters = new ModifyOrderRequestParameters() };
        }

        ViewModel.Order = order;
        var quantity = order.RemainingQuantity;
        // Remaining quantity is held in lots. When the symbol type is displayed in units, it is
        // scaled by LotSize, e.g. 2 lots with a lot size of 100 gives 200. With no symbol, the raw
        // remaining quantity is kept.
        if (order.Symbol != null && !Application.Instance.NeedDisplayQuantityInLots(order.Symbol.SymbolType))
        {
            quantity *= order.Symbol.LotSize;
        }

        return new OrderEntryModel()
        {
            OrderParameters = new ModifyOrderRequestParameters(order) { Quantity = quantity },
            BracketsParameters = new OrderEntryBracketsParameters()
            {
                MultipleBracketsSettings = new BracketsSettings()
                {
                    StopLossItems = order.StopLossItems!,
                    TakeProfitItems = order.TakeProfitItems!,
                },
            }
        };
    }
}
