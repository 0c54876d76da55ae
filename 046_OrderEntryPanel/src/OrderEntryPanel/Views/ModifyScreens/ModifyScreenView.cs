/*
 * Base for the modify screens, owning the modify and cancel buttons and a list of info rows that
 * subclasses add through AddInfoController. Localize and Dispose walk that list, so every
 * registered row is translated and released with the screen. Subclass overrides call the base
 * Initialize first, and Localize or Dispose need Initialize to have run.
 */
using System.Collections.Generic;
using OrderEntryPanel.ViewControllers.ModifyScreens;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.BusinessLayer.DataBinding.Mvvm;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace OrderEntryPanel.Views.ModifyScreens;

public class ModifyScreenView : BindableView, IOrderEntryView
{
    /// <summary>
    /// Filled only by AddInfoController.
    /// </summary>
    private readonly IList<InfoViewController> infoControllers;

    private ButtonViewController modifyButton;
    private ButtonViewController cancelButton;

    /// <summary>
    /// Subclasses override this to relabel the modify button; Localize translates whatever text it
    /// returns.
    /// </summary>
    private protected virtual string ButtonText => "Modify";

    protected ModifyScreenView()
    {
        this.infoControllers = new List<InfoViewController>();
    }

    public virtual void Initialize(INativeWindow window)
    {
        this.modifyButton = new ButtonViewController(window.Browser, "modify");
        this.modifyButton.Initialize();
        this.modifyButton.Populate();

        this.cancelButton = new ButtonViewController(window.Browser, "cancel");
        this.cancelButton.Initialize();
        this.cancelButton.Populate();
    }

    protected override void BindContext()
    {
        // The modify button binds its command by the single name, and cancel binds to
        // cancelCommand; both are bound before base.BindContext runs.
        this.Bind(this.modifyButton, "command").ApplyValue();
        this.Bind(this.cancelButton, "command", "cancelCommand").ApplyValue();

        base.BindContext();
    }

    /// <summary>
    /// Empty hook; subclasses forward ticks to their own controllers.
    /// </summary>
    public virtual void OnTimerTick()
    {
    }

    public virtual void Localize()
    {
        foreach (var infoController in this.infoControllers)
        {
            infoController.Localize();
        }

        this.modifyButton.Text = loc._(this.ButtonText);
        this.cancelButton.Text = loc._("Cancel");
    }

    public override void Dispose()
    {
        foreach (var infoController in this.infoControllers)
        {
            infoController.Dispose();
        }

        this.modifyButton.Dispose();
        this.cancelButton.Dispose();

        base.Dispose();
    }

    /// <summary>
    /// Creates, initializes and populates the row, then registers it so Localize and Dispose cover
    /// it, and returns it so the caller can bind it.
    /// </summary>
    protected InfoViewController AddInfoController(IHtmlBindable bindable, string labelText)
    {
        var infoController = new InfoViewController(bindable, labelText);
        infoController.Initialize();
        infoController.Populate();

        this.infoControllers.Add(infoController);

        return infoController;
    }
}
