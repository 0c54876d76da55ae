/*
 * Drives a button that summarises the order's stop-loss and take-profit brackets and opens the
 * "MultipleBracketsScreen" plugin to edit them. The bound StopLossItems, TakeProfitItems and
 * Quantity setters rebuild BracketsContainer snapshots through ProcessBrackets and refresh the
 * button text. The plugin returns edited containers through Callback, which turns them back into
 * SlTpHolder lists while ignoreProcessBrackets stops the setters from rebuilding. Each side infers
 * absolute or percentage quantity from its items.
 */
#nullable enable
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace OrderEntryPanel.ViewControllers.Brackets.Multiple;

public sealed class MultipleBracketsViewController : ButtonViewController
{
    /// <summary>
    /// This CSS class is added while at least one bracket exists and removed otherwise.
    /// </summary>
    private const string CSS_CLASS_READY = "ready";

    private Symbol? symbol;
    private IList<SlTpHolder>? stopLossItems;
    private IList<SlTpHolder>? takeProfitItems;
    private double quantity;
    /// <summary>
    /// This inner button shows the summary text and opens the setup screen; it shares the element
    /// id "multi_sltp" with this controller.
    /// </summary>
    private readonly ButtonViewController openBracketsSetupButtonViewController;
    /// <summary>
    /// These containers are the snapshots handed to the setup screen as "SL" and "TP".
    /// </summary>
    private BracketsContainer? stopLoss;
    private BracketsContainer? takeProfit;
    /// <summary>
    /// A random marker per instance, sent with each open-plugin command.
    /// </summary>
    private readonly string marker;
    private QuantityMeasurement slQuantityMeasurement;
    private QuantityMeasurement tpQuantityMeasurement;
    /// <summary>
    /// True only while Callback runs.
    /// </summary>
    private bool ignoreProcessBrackets;

    [Bindable("symbol")]
    private Symbol? Symbol
    {
        get => symbol;
        set => SetValue(ref symbol, value);
    }

    [Bindable("stopLossItems")]
    private IList<SlTpHolder>? StopLossItems
    {
        get => stopLossItems;
        set
        {
            if (!SetValue(ref stopLossItems, value))
            {
                return;
            }

            // While Callback is running, the container has already come from the screen, so only
            // the list is stored and no rebuild happens.
            if (ignoreProcessBrackets)
            {
                return;
            }

            if (StopLossItems != null)
            {
                // Absolute is chosen when every item has a NaN percentage; because All is true for
                // an empty list, an empty list also switches the side to Absolute.
                slQuantityMeasurement = StopLossItems.All(i => double.IsNaN(i.QuantityPercentage))
                    ? QuantityMeasurement.Absolute
                    : QuantityMeasurement.Percentage;
            }

            ProcessBrackets(ref stopLoss, StopLossItems, slQuantityMeasurement);

            UpdateButtonText();
        }
    }

    [Bindable("takeProfitItems")]
    private IList<SlTpHolder>? TakeProfitItems
    {
        get => takeProfitItems;
        set
        {
            if (!SetValue(ref takeProfitItems, value))
            {
                return;
            }

            if (ignoreProcessBrackets)
            {
                return;
            }

            if (TakeProfitItems != null)
            {
                tpQuantityMeasurement = TakeProfitItems.All(i => double.IsNaN(i.QuantityPercentage))
                    ? QuantityMeasurement.Absolute
                    : QuantityMeasurement.Percentage;
            }

            ProcessBrackets(ref takeProfit, TakeProfitItems, tpQuantityMeasurement);

            UpdateButtonText();
        }
    }

    [Bindable("quantity")]
    private double Quantity
    {
        get => quantity;
        set
        {
            if (!SetValue(ref quantity, value))
            {
                return;
            }

            // A new order quantity changes derived percentages, so both sides are rebuilt.
            ProcessBrackets(ref stopLoss, StopLossItems, slQuantityMeasurement);

            ProcessBrackets(ref takeProfit, TakeProfitItems, tpQuantityMeasurement);

            UpdateButtonText();
        }
    }

    protected override string MainElementId => ElementId;

    public MultipleBracketsViewController(IHtmlBindable bindedObject)
        : base(bindedObject, "multi_sltp")
    {
        openBracketsSetupButtonViewController = new ButtonViewController(BindedObject, "multi_sltp");
        marker = Guid.NewGuid().ToString("N");
        // Both sides start as Percentage until items or the screen decide otherwise.
        slQuantityMeasurement = QuantityMeasurement.Percentage;
        tpQuantityMeasurement = QuantityMeasurement.Percentage;
    }

    protected override void OnInitialize()
    {
        base.OnInitialize();

        openBracketsSetupButtonViewController.Initialize();
        openBracketsSetupButtonViewController.Click += OpenBracketsSetupButtonViewController_Click;

        // These assignments go through the setters: the empty lists give disabled containers,
        // Absolute measurement and the "No brackets set up" text.
        StopLossItems = new List<SlTpHolder>();
        TakeProfitItems = new List<SlTpHolder>();
    }

    protected override void OnPopulate()
    {
        base.OnPopulate();

        openBracketsSetupButtonViewController.Populate();
    }

    protected override void UpdateVisibility()
    {
        base.UpdateVisibility();

        // The controller repopulates each time it becomes visible.
        if (Visible)
        {
            Populate();
        }
    }

    private double CalculateQuantity(QuantityMeasurement quantityMeasurement, SlTpHolder x)
    {
        if (quantityMeasurement == QuantityMeasurement.Percentage)
        {
            // A missing percentage is derived from the absolute quantity: an item Quantity of 2
            // against an order Quantity of 4 gives 50. With an order quantity of 0, the NaN
            // percentage is returned as it is.
            if (double.IsNaN(x.QuantityPercentage) && Quantity != 0)
            {
                return x.Quantity / Quantity * 100;
            }
            else
            {
                return x.QuantityPercentage;
            }
        }
        else
        {
            return x.Quantity;
        }
    }

    private void OpenBracketsSetupButtonViewController_Click(object? sender, EventArgs e)
    {
        // The screen receives the callback, the current containers, the symbol and the quantity.
        Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
        {
            Name = "MultipleBracketsScreen",
            Parameters = new PluginParameters("CALLBACK", new Action<BracketsContainer?, BracketsContainer?>(Callback))
                .Add("SL", stopLoss)
                .Add("TP", takeProfit)
                .Add("Symbol", Symbol)
                .Add("Quantity", Quantity),
            Marker = marker
        });
    }

    private void Callback(BracketsContainer? slContainer, BracketsContainer? tpContainer)
    {
        try
        {
            ignoreProcessBrackets = true;
            stopLoss = slContainer;
            // Both containers are dereferenced, so the screen must return non-null containers for
            // both sides.
            slQuantityMeasurement = slContainer!.QuantityMeasurement;

            if (stopLoss?.Enabled == true)
            {
                // Returned prices are treated as offsets, and each Qty fills either the absolute
                // or the percentage field, with the other set to NaN.
                StopLossItems = stopLoss.ItemsList.Select(x => SlTpHolder.CreateSL(
                    x.Price,
                    PriceMeasurement.Offset,
                    x.Trailing,
                    slQuantityMeasurement == QuantityMeasurement.Absolute ? x.Qty : double.NaN,
                    slQuantityMeasurement == QuantityMeasurement.Percentage ? x.Qty : double.NaN
                )).ToList();
            }
            else
            {
                StopLossItems = new List<SlTpHolder>();
            }

            takeProfit = tpContainer;
            tpQuantityMeasurement = tpContainer!.QuantityMeasurement;

            if (takeProfit?.Enabled == true)
            {
                // Take-profit items carry no trailing flag.
                TakeProfitItems = takeProfit.ItemsList.Select(x => SlTpHolder.CreateTP(
                    x.Price,
                    PriceMeasurement.Offset,
                    tpQuantityMeasurement == QuantityMeasurement.Absolute ? x.Qty : double.NaN,
                    tpQuantityMeasurement == QuantityMeasurement.Percentage ? x.Qty : double.NaN
                )).ToList();
            }
            else
            {
                TakeProfitItems = new List<SlTpHolder>();
            }

            // The setters skipped their text refresh because of the flag, so the text is refreshed
            // once here.
            UpdateButtonText();
        }
        finally
        {
            // The flag is reset in finally, so a failure inside Callback does not leave later
            // edits ignored.
            ignoreProcessBrackets = false;
        }
    }

    private void UpdateButtonText()
    {
        var hasSlItems = StopLossItems != null && StopLossItems.Any();
        var hasTpItems = TakeProfitItems != null && TakeProfitItems.Any();

        if (hasSlItems || hasTpItems)
        {
            var text = string.Empty;

            if (hasSlItems)
            {
                text += $"SL: {FormatItems(slQuantityMeasurement, StopLossItems!)}";
            }

            if (hasTpItems)
            {
                text += $"TP: {FormatItems(tpQuantityMeasurement, TakeProfitItems!)}";
            }

            openBracketsSetupButtonViewController.Text = text;
            openBracketsSetupButtonViewController.AddClass(CSS_CLASS_READY);
        }
        else
        {
            openBracketsSetupButtonViewController.Text = "No brackets set up";
            openBracketsSetupButtonViewController.RemoveClass(CSS_CLASS_READY);
        }
    }

    private void ProcessBrackets(ref BracketsContainer? container, IList<SlTpHolder>? brackets, QuantityMeasurement quantityMeasurement)
    {
        if (brackets != null)
        {
            // In percentage mode, derived percentages are written back to the holders so the
            // button text can show them.
            if (quantityMeasurement == QuantityMeasurement.Percentage)
            {
                foreach (var item in brackets)
                {
                    item.QuantityPercentage = CalculateQuantity(quantityMeasurement, item);
                }
            }

            // When the list is non-null the container is always replaced, and Enabled is false for
            // an empty list. A null list leaves the container untouched.
            container = new BracketsContainer
            {
                Enabled = brackets.Any(),
                QuantityMeasurement = quantityMeasurement,
                ItemsList = brackets.Select(x => new Bracket
                {
                    Price = x.Price,
                    Qty = CalculateQuantity(quantityMeasurement, x),
                    Trailing = x.IsTrailing
                }).ToList()
            };
        }
    }

    private string FormatItems(QuantityMeasurement quantityMeasurement, IEnumerable<SlTpHolder> items)
    {
        // Each item is shown as price-quantity, with offsets formatted in ticks ("t") and
        // percentages rounded, for example "<offset>-50%". A Symbol is required whenever items
        // exist.
        return string.Join(", ", items.Select(x =>
           $"{(x.PriceMeasurement == PriceMeasurement.Offset ? Symbol!.FormatOffset(x.Price, "t") : Symbol!.FormatPrice(x.Price))}-" +
           $"{(quantityMeasurement == QuantityMeasurement.Percentage ? $"{x.QuantityPercentage:N0}%" : Symbol!.FormatQuantity(x.Quantity, true, false))}"));
    }
}
