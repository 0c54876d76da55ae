/*
 * Stores an order entry setup as a named template that round-trips through the platform settings
 * system. The Settings getter flattens the name, the nested model's settings, the
 * quantity-defining setting name, the quick buttons mode and the optional quick buttons into
 * setting items. The setter reads the same keys back. The view-model constructor builds a template
 * from the live panel, and the copy constructor passes the origin's settings through that setter.
 */
using System.Collections.Generic;
using OrderEntryPanel.ViewModels;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins.OrderEntry;

namespace OrderEntryPanel.Models;

internal sealed class OrderEntryTemplate : ICustomizable
{
    public string Name { get; set; } = null!;

    public OrderEntryModel OrderEntryModel { get; set; } = null!;

    public string QuantityDefiningSettingName { get; set; } = null!;

    public string? QuantityQuickButtons { get; set; } = null!;

    public string QuickButtonsMode { get; set; } = null!;

    public IList<SettingItem> Settings
    {
        get
        {
            var settings = new List<SettingItem>
            {
                new SettingItemString("name", Name),
                new SettingItemGroup("orderEntryModel", OrderEntryModel.Settings),
                new SettingItemString("quantityDefiningSettingName", QuantityDefiningSettingName),
                new SettingItemString("quickButtonsMode", QuickButtonsMode)
            };

            if (QuantityQuickButtons != null)
            {
                settings.Add(new SettingItemString("quantityQuickButtons", QuantityQuickButtons));
            }

            return settings;
        }
        set
        {
            // A missing "name" key keeps the current Name.
            Name = value.GetValueOrDefault<string>(Name, "name");

            // The model is replaced only when the "orderEntryModel" group is present; otherwise
            // the previous instance stays, which is null on a fresh template.
            if (value.TryGetValue<IList<SettingItem>>("orderEntryModel", out var itemList))
            {
                OrderEntryModel = new OrderEntryModel
                {
                    Settings = itemList
                };
            }

            // Unlike the neighbouring keys, this one defaults to null, so a missing key clears the
            // value.
            QuantityDefiningSettingName = value.GetValueOrDefault<string>(null, "quantityDefiningSettingName");

            QuickButtonsMode = value.GetValueOrDefault<string>(QuickButtonsMode, "quickButtonsMode");

            // The getter writes this key only when the value is non-null, so its absence leaves
            // the existing quick buttons untouched.
            if (value.TryGetValue<string>("quantityQuickButtons", out var buttons))
            {
                QuantityQuickButtons = buttons;
            }
        }
    }

    public OrderEntryTemplate()
    {
    }

    public OrderEntryTemplate(OrderEntryViewModel viewModel, string? name = null) : this()
    {
        Name = name!;
        OrderEntryModel = viewModel.GetModel();
        // Symbol and account are cleared on the model returned by GetModel, so the template keeps
        // only order settings and no instrument or account.
        OrderEntryModel.OrderParameters.Symbol = null!;
        OrderEntryModel.OrderParameters.Account = null!;

        QuantityDefiningSettingName = viewModel.QuantityDefiningSettingName!;

        // Quick buttons and their mode come only from the embedded view model; for other view
        // models both stay null.
        if (viewModel is EmbeddedOrderEntryViewModel embeddedViewModel)
        {
            QuantityQuickButtons = embeddedViewModel.QuickButtons;
            QuickButtonsMode = embeddedViewModel.QuickButtonsMode;
        }
    }

    public OrderEntryTemplate(OrderEntryTemplate origin)
    {
        // Copying goes through the Settings getter and setter, so the nested model is rebuilt from
        // the origin's settings list.
        Settings = origin.Settings;
    }
}
