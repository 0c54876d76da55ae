/*
 * A bindable, property-notifying, disposable bracket view controller with visibility, initialize
 * and populate steps, localization and a timer tick hook.
 */
using System;
using System.ComponentModel;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;

namespace OrderEntryPanel.ViewControllers.Brackets.Single;

public interface IBracketViewController : IBindableEntity, INotifyPropertyChanged, IDisposable
{
    bool Visible { get; set; }

    void Initialize();
    void Populate();

    void Localize();

    void OnTimerTick();
}
