/*
 * Keeps a bindable collection of trading signals in step with the core's signal feed and exposes
 * two table commands that open other plugins for the chosen signal. The constructor subscribes to
 * signal updates and Dispose unsubscribes. Populate must run before any update arrives, because
 * the handler adds to and removes from the collection that Populate creates. Both commands read
 * the signal from the clicked row's DataObject, and the details screen is handed OpenOrderEntry as
 * a callback so it can open order entry for the same signal.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows.Input;

using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.BusinessLayer.DataBinding.Commands;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Table;

namespace TradingSignalsPanel.ViewModels;

internal class TradingSignalsViewModel : BindableEntity, IDisposable
{
    private ObservableCollection<TradingSignal> tradingSignals;

    [Bindable("items")]
    ObservableCollection<TradingSignal> TradingSignals
    {
        get => tradingSignals;
        set
        {
            // The panel's items comparer is passed so SetValue compares the old and new
            // collections with it.
            SetValue(ref tradingSignals, value, TradingSignalsPanel.ItemsEqualityComparer);
        }
    }

    [Bindable("openDetailsScreenCommand")]
    ICommand OpenDetailsScreenCommand { get; }
    
    [Bindable("openOrderEntryCommand")]
    ICommand OpenOrderEntryCommand { get; }

    public TradingSignalsViewModel()
    {
        OpenDetailsScreenCommand = new BindingCommand(OnOpenDetailsScreen);
        OpenOrderEntryCommand = new BindingCommand(OnOpenOrderEntry);

        Core.Instance.TradingSignalUpdate += CoreOnTradingSignalUpdate;
    }

    public void Populate()
    {
        // Takes a snapshot of the core's current signals; later changes reach the collection only
        // through CoreOnTradingSignalUpdate.
        TradingSignals = new ObservableCollection<TradingSignal>(Core.Instance.TradingSignals);
    }

    public void Dispose()
    {
        Core.Instance.TradingSignalUpdate -= CoreOnTradingSignalUpdate;
    }

    private void OpenOrderEntry(TradingSignal signal)
    {
        Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
        {
            Name = "SingleOrderEntryPanel",
            Parameters = new PluginParameters("PARAMETER", signal)
        });
    }

    private void CoreOnTradingSignalUpdate(object sender, TradingSignalEventArgs e)
    {
        if (e.TradingSignal == null)
            return;

        // Only creation and removal change the collection; other lifecycle events are ignored
        // here. Remove uses the collection's default equality, so a removal event must carry a
        // signal equal to the stored one.
        if (e.Lifecycle == EntityLifecycle.Created)
            TradingSignals.Add(e.TradingSignal);

        if (e.Lifecycle == EntityLifecycle.Removed)
            TradingSignals.Remove(e.TradingSignal);
    }

    private void OnOpenDetailsScreen(object obj)
    {
        if (obj is not TableCommandParameters commandParameters ||
            commandParameters.Row?.item?.DataObject is not TradingSignal tradingSignal)
            return;

        Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
        {
            Name = "TradingSignalDetailsScreen",
            Parameters = new PluginParameters("PARAMETER", tradingSignal)
                .Add("CALLBACK", new Action<TradingSignal>(OpenOrderEntry))
        });
    }

    private void OnOpenOrderEntry(object obj)
    {
        if (obj is not TableCommandParameters commandParameters ||
            commandParameters.Row?.item?.DataObject is not TradingSignal tradingSignal)
            return;

        OpenOrderEntry(tradingSignal);
    }
}
