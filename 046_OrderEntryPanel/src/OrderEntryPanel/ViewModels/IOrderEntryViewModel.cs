/*
 * Order entry view model contract. It exposes a symbol and an account, is filled from an
 * OrderEntryModel, takes settings-update and timer-tick calls, and carries a flag for populating
 * in progress.
 */
using System;
using System.ComponentModel;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.OrderEntry;

namespace OrderEntryPanel.ViewModels;

public interface IOrderEntryViewModel : IBindableEntity, INotifyPropertyChanged, IDisposable
{
    Symbol Symbol { get; }
    Account Account { get; }

    void OnNeedUpdateSettings();

    bool IsPopulatingNow { get; set; }

    void Populate(OrderEntryModel model);

    void OnTimerTick();
}

/// <summary>
/// Adds a settable native window and a settable Position to the base order entry contract.
/// </summary>
public interface IPositionViewModel : IOrderEntryViewModel
{
    INativeWindow Window { get; set; }

    Position Position { get; set; }
}
