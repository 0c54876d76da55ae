/*
 * Builds the position-modify screen by adding stop-loss and take-profit bracket controllers to
 * PositionScreenView. Both controllers are set to CalculateForPosition. Each is bound to the
 * context's symbol, its account, its own bracket, and the side, quantity and open price of the
 * context's position. Tick, localization and disposal reach the base class as well as both
 * controllers.
 */
using OrderEntryPanel.Converters;
using OrderEntryPanel.ViewControllers.Brackets.Single.BracketViewController;
using OrderEntryPanel.ViewControllers.Brackets.Single.Behaviors;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.BusinessLayer.DataBinding.Converters;
using TradingPlatform.PresentationLayer.Plugins;

namespace OrderEntryPanel.Views.ModifyScreens;

public class ModifyPositionScreenView : PositionScreenView
{
    private BracketViewController stopLossController;
    private BracketViewController takeProfitController;

    public override void Initialize(INativeWindow window)
    {
        base.Initialize(window);

        // CalculateForPosition is set in the initializer, so it is in place before Initialize and
        // Populate run.
        this.stopLossController = new BracketViewController(window.Browser, "stop_loss", new StopLossBehavior())
        {
            CalculateForPosition = true
        };
        this.stopLossController.Initialize();
        this.stopLossController.Populate();

        this.takeProfitController = new BracketViewController(window.Browser, "take_profit", new TakeProfitBehavior())
        {
            CalculateForPosition = true
        };
        this.takeProfitController.Initialize();
        this.takeProfitController.Populate();
    }

    protected override void BindContext()
    {
        base.BindContext();

        this.BindBracketController(this.stopLossController, "stopLoss");
        this.BindBracketController(this.takeProfitController, "takeProfit");
    }

    /// <summary>
    /// Side, quantity and price all come from the context's position; a null position yields null
    /// for each through the null-conditional access.
    /// </summary>
    private void BindBracketController(IBindableEntity controller, string bracketBindingName)
    {
        this.Bind(controller, "symbol");
        this.Bind(controller, "account");
        this.Bind(controller, "bracket", bracketBindingName);

        this.Bind(controller, "side", "position")
            .WithConvertor(new ValueConverter<Position>(p => p?.Side));

        this.Bind(controller, "quantity", "position")
            .WithConvertor(new ValueConverter<Position>(p => p?.Quantity));

        // The bracket price is the position's open price; no trigger price is bound on this
        // screen.
        this.Bind(controller, "price", "position")
            .WithConvertor(new ValueConverter<Position>(p => p?.OpenPrice));
    }

    public override void OnTimerTick()
    {
        base.OnTimerTick();

        this.stopLossController.OnTimerTick();
        this.takeProfitController.OnTimerTick();
    }

    public override void Localize()
    {
        base.Localize();

        this.stopLossController.Localize();
        this.takeProfitController.Localize();
    }

    public override void Dispose()
    {
        // Controllers are disposed before base.Dispose.
        this.stopLossController.Dispose();
        this.takeProfitController.Dispose();

        base.Dispose();
    }
}
