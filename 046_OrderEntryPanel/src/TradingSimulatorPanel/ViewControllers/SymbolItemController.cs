/*
 * Drives one symbol row of the simulator panel: a crypto symbol lookup, an action button and a
 * remove button, each bound under this row's element id. The lookup selection and the SymbolItem
 * model are kept in step both ways, with an equality check that stops the change from bouncing
 * back. The simulator's state decides which controls are editable or shown, applied once on
 * populate and again on each StateChanged. OnInitialize wires the child controllers and events
 * before OnPopulate fills them, and Dispose unhooks the simulator and child handlers. The action
 * button opens a context menu whose entries open panels for the simulated counterpart of the row's
 * symbol.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using TradingSimulatorPanel.Business;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using SimulationEnvironmentControls.Models;
using TradingPlatform.BusinessLayer.DataBinding.Mvvm;
namespace TradingSimulatorPanel.ViewControllers
{
  #region Using directives


  #endregion

  internal sealed class SymbolItemController : TemplateViewController
  {
    #region Private fields

    private readonly TradingSimulator tradingSimulator;
    private readonly SymbolLookupViewController symbolLookupViewController;
    private readonly ButtonViewController actionButton;
    private readonly ButtonViewController removeButton;
    /// <summary>
    /// Model for this row; it is also the key handed to the simulator when removing the row or
    /// resolving its simulated symbol.
    /// </summary>
    private readonly SymbolItem symbolItemItem;


    #endregion

    #region Ctor

    public SymbolItemController(
      IHtmlBindable bindedObject,
      string parentId,
      SymbolItem SymbolItem,
      TradingSimulator tradingSimulator)
      : base(bindedObject, "symbol_item", parentId)
    {
      this.tradingSimulator = tradingSimulator;
      this.symbolItemItem = SymbolItem;

      // Child ids are derived from this row's ElementId, e.g. "row1" gives "row1:symbol_lookup",
      // so several rows never clash; the filter offers only crypto symbols from the three listed
      // connection types.
      this.symbolLookupViewController =
        new SymbolLookupViewController(this.BindedObject, this.ElementId + ":symbol_lookup")
        {
          Filtration = new SymbolLookupViewControllerFiltration()
          {
            FiltrationType = SymbolLookupViewControllerFiltrationType.SymbolType,
            SymbolTypelist = new List<SymbolType>
            {
              SymbolType.Crypto
            },
            ConnectionTypelist = new List<ConnectionType>
            {
              ConnectionType.BluZen,
              ConnectionType.Simulation,
              ConnectionType.Zen,
            }
          }
        };
      this.actionButton = new ButtonViewController(this.BindedObject, this.ElementId + ":action");
      this.removeButton = new ButtonViewController(this.BindedObject, this.ElementId + ":remove");
    }

    #endregion

    #region Methods

    /// <summary>
    /// Removes the row's markup first, then disposes, which unhooks the handlers so a removed row
    /// no longer reacts to simulator changes.
    /// </summary>
    public void Remove()
    {
      this.BindedObject.UpdateHtml(this.ElementId, HtmlAction.Remove, string.Empty);
      this.Dispose();
    }

    public override void Focus()
    {
      this.symbolLookupViewController?.Focus();
    }

    public override void Localize()
    {
      base.Localize();

      this.symbolLookupViewController.Localize();

      // Titles go on the icon sub-elements of the buttons, whose ids extend the button ids with
      // ":icon".
      this.BindedObject.UpdateHtml(this.ElementId + ":remove:icon", HtmlAction.SetTitle, TradingPlatform.BusinessLayer.loc._("Remove symbol"));
      this.BindedObject.UpdateHtml(this.ElementId + ":action:icon", HtmlAction.SetTitle, TradingPlatform.BusinessLayer.loc._("Open panel"));
    }

    protected override void OnInitialize()
    {
      base.OnInitialize();

      this.tradingSimulator.StateChanged += this.TradingSimulator_StateChanged;
      this.symbolItemItem.SymbolChanged += this.Symboltem_SymbolChanged;

      this.symbolLookupViewController.Initialize();
      this.symbolLookupViewController.ValueChanged += SymbolLookupViewController_ValueChanged;
      // Seeds the lookup with the model's current symbol so the row opens showing it.
      this.symbolLookupViewController.SelectedSymbol = this.symbolItemItem.Symbol;

      this.actionButton.Initialize();
      this.actionButton.Click += this.ActionButton_Click;

      this.removeButton.Initialize();
      this.removeButton.Click += this.RemoveButton_Click;
    }

    protected override void OnPopulate()
    {
      base.OnPopulate();

      this.symbolLookupViewController.Populate();
      this.actionButton.Populate();
      this.removeButton.Populate();

      // Applies the current simulator state once, since the state may already be set before this
      // row exists and no StateChanged would follow.
      this.TradingSimulator_StateChanged();
    }

    public override void Dispose()
    {
      this.tradingSimulator.StateChanged -= this.TradingSimulator_StateChanged;

      this.symbolLookupViewController.ValueChanged -= SymbolLookupViewController_ValueChanged;
      this.symbolLookupViewController.Dispose();

      this.actionButton.Click -= this.ActionButton_Click;
      this.actionButton.Dispose();

      this.removeButton.Click -= this.RemoveButton_Click;
      this.removeButton.Dispose();

      base.Dispose();
    }

    private void TradingSimulator_StateChanged()
    {
      // While waiting for a connection or running, the symbol is locked and cannot be removed; the
      // action button shows, enabled only when running. In any other state the lookup is editable,
      // the remove button shows and the action button is hidden.
      switch (this.tradingSimulator.State)
      {
        case TradingSimulatorState.WaitingForConnection:
          this.symbolLookupViewController.Enabled = false;
          this.actionButton.Visible = true;
          this.actionButton.Enabled = false;
          this.removeButton.Visible = false;
          break;

        case TradingSimulatorState.Running:
          this.symbolLookupViewController.Enabled = false;
          this.actionButton.Visible = true;
          this.actionButton.Enabled = true;
          this.removeButton.Visible = false;
          break;

        default:
          this.symbolLookupViewController.Enabled = true;
          this.actionButton.Visible = false;
          this.removeButton.Visible = true;
          break;
      }
    }

    private void Symboltem_SymbolChanged()
    {
      if (this.symbolLookupViewController is null) return;
      // Without this check, a lookup change would set the model, the model's SymbolChanged would
      // set the lookup again, and the two could keep re-raising each other.
      if (this.symbolItemItem.Symbol == this.symbolLookupViewController.SelectedSymbol) return;
      this.symbolLookupViewController.SelectedSymbol = this.symbolItemItem.Symbol;
    }
    private void SymbolLookupViewController_ValueChanged(ViewController viewController)
    {
      // Whatever the lookup holds, including no selection, is written straight into the model.
      this.symbolItemItem.Symbol = this.symbolLookupViewController?.SelectedSymbol;
    }

    private void RemoveButton_Click(object sender, EventArgs e)
    {
      // The simulator owns the symbol list; removing the row's markup is left to whatever reacts
      // to this removal.
      this.tradingSimulator.RemoveSymbol(this.symbolItemItem);
    }

    private void ActionButton_Click(object sender, EventArgs e)
    {
      // If the simulator has no simulated symbol for this row, no menu is shown.
      var simulatedSymbol = this.tradingSimulator?.GetSimulatedSymbolByOriginal(this.symbolItemItem);
      if (simulatedSymbol is null) return;

      var position = this.Bounds;
      // The menu is centred on the row using integer division, e.g. bounds X=10, Y=20, Width=101,
      // Height=30 give (60, 35).
      var menuPosition = new Point(position.X + position.Width / 2, position.Y + position.Height / 2);

      // Opens the context menu plugin with nine entries, each bound to the same simulated symbol
      // rather than the original one.
      Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
      {
        Name = "ContextMenuPlugin",
        Parameters = new PluginParameters("PARAMETER", new NativeContextMenu()
        {
          Position = menuPosition,
          Items = new List<NativeMenuItem>()
          {
            CreateMenuItem("SingleOrderEntryPanel", TradingPlatform.BusinessLayer.loc._("Order entry"), simulatedSymbol),
            CreateMenuItem("ChartPanel", TradingPlatform.BusinessLayer.loc._("Chart"), simulatedSymbol),
            CreateMenuItem("LadderViewPanel", TradingPlatform.BusinessLayer.loc._("DOM Trader"), simulatedSymbol),
            CreateMenuItem("MarketDepthPanel", TradingPlatform.BusinessLayer.loc._("Market Depth"), simulatedSymbol),
            CreateMenuItem("TimeAndSalesPanel", TradingPlatform.BusinessLayer.loc._("Time & Sales"), simulatedSymbol),
            CreateMenuItem("DomSurfacePanel", TradingPlatform.BusinessLayer.loc._("DOM surface"), simulatedSymbol),
            CreateMenuItem("TPOChartPanel", TradingPlatform.BusinessLayer.loc._("TPO Chart"), simulatedSymbol),
            CreateMenuItem("SymbolDetailsPanel", TradingPlatform.BusinessLayer.loc._("Symbol Info"), simulatedSymbol),
            CreateMenuItem("AccountPerformancePanel", TradingPlatform.BusinessLayer.loc._("Account performance"), simulatedSymbol),
          }
        })
      });
    }

    /// <summary>
    /// Each item captures its panel name and symbol, so a click opens that panel with the symbol
    /// passed under the "SYMBOL" parameter.
    /// </summary>
    private NativeMenuItem CreateMenuItem(string panelName, string title, Symbol symbol)
    {
      return new NativeMenuItem()
      {
        Text = title,
        Action = new NativeMenuItemHandler((x) =>
        {
          Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
          {
            Name = panelName,
            Parameters = new PluginParameters().Add("SYMBOL", symbol),
            CommandCallback = (plugin) =>
            {
              // Once the account performance panel opens, it also gets the symbol's default
              // account, but only when the plugin exposes ICurrentAccount.
              if (plugin.Name == "AccountPerformancePanel")
              {
                if (plugin is ICurrentAccount tmpPlugin)
                {
                  tmpPlugin.CurrentAccount = symbol.GetDefaultAccount(null);
                }
              }
            },
          });
        })
      };
    }
    #endregion
  }
}
