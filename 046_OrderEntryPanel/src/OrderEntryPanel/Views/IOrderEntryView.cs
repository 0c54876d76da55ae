/*
 * A bindable, localizable, disposable order entry view that is initialized with a native window
 * and receives timer ticks.
 */
using System;
using TradingPlatform.BusinessLayer.DataBinding.Mvvm;
using TradingPlatform.PresentationLayer.Plugins;

namespace OrderEntryPanel.Views;

public interface IOrderEntryView : IBindableView, IDisposable, ILocalizable
{
    void Initialize(INativeWindow window);
    void OnTimerTick();
}
