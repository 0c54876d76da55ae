/*
 * Generic base for order-entry plugins that pairs a view model with a view bound to it. Initialize
 * creates both. Populate asks the subclass for a model through GetModelForPopulate and loads it
 * into the view model. While IsPopulatingNow is set, view-model property changes are not forwarded
 * to OnViewModelPropertyChanged, so subclasses react only to changes made after population. Timer
 * ticks reach the view model and view once the plugin state reaches Populating.
 */
using System;
using System.ComponentModel;
using OrderEntryPanel.ViewModels;
using OrderEntryPanel.Views;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.OrderEntry;
using Size = System.Drawing.Size;

namespace OrderEntryPanel
{
    public abstract class OrderEntry<TViewModel, TView> : Plugin where TViewModel : IOrderEntryViewModel, new()  where TView : IOrderEntryView, new()
    {
        private protected TViewModel ViewModel;
        private protected TView View;

        private protected OrderEntry() : base() { }

        /// <inheritdoc />
        /// <summary>
        /// Initializes the plugin
        /// </summary>
        public override void Initialize()
        {
            base.Initialize();

            // The flag starts true, so property changes made before the first Populate are also
            // suppressed.
            this.ViewModel = new TViewModel {IsPopulatingNow = true};
            this.ViewModel.PropertyChanged += this.ViewModelOnPropertyChanged;

            this.View = new TView();
            this.View.Initialize(this.Window);
            this.View.BindingContext = this.ViewModel;
        }

        /// <inheritdoc />
        /// <summary>
        /// Populates plugin
        /// </summary>
        /// <param name="args">Arguments</param>
        public override void Populate(PluginParameters args = null)
        {
            // Exceptions from population are logged and not rethrown. The finally block always
            // clears the flag, so later changes are forwarded even after a failure.
            try
            {
                ViewModel.IsPopulatingNow = true;

                base.Populate(args);

                this.OnPopulate(args);
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
            finally
            {
                ViewModel.IsPopulatingNow = false;
            }
        }

        private protected virtual void OnPopulate(PluginParameters args = null)
        {
            OrderEntryModel model = this.GetModelForPopulate(args);

            this.ViewModel.Populate(model);

            this.Localize();
        }

        /// <inheritdoc />
        public override void UpdateSettings()
        {
            base.UpdateSettings();
            this.ViewModel.OnNeedUpdateSettings();
        }

        /// <inheritdoc />
        public override void Localize()
        {
            // The view is localized before the base plugin.
            this.View.Localize();

            base.Localize();
        }

        /// <inheritdoc />
        public override void OnAsyncTimer()
        {
            // Ticks that arrive before population has begun are ignored entirely, including the
            // base handling.
            if (this.PluginState < PluginState.Populating)
            {
                return;
            }

            this.ViewModel?.OnTimerTick();
            this.View?.OnTimerTick();

            base.OnAsyncTimer();
        }

        /// <inheritdoc />
        public override void Dispose()
        {
            // The view is disposed before the view model it binds to, and both are disposed before
            // the base.
            this.View?.Dispose();
            this.ViewModel?.Dispose();

            base.Dispose();
        }
        
        private void ViewModelOnPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            // Changes raised while the model is being loaded are dropped here rather than passed
            // to subclasses.
            if (this.ViewModel.IsPopulatingNow)
            {
                return;
            }

            this.OnViewModelPropertyChanged(e.PropertyName);
        }

        private protected virtual void OnViewModelPropertyChanged(string propertyName)
        {

        }

        private protected abstract OrderEntryModel GetModelForPopulate(PluginParameters args = null);
    }
}
