using System.Collections.Generic;
using System.Linq;
using System.Windows.Input;
using OrderEntryPanel.Models.Misc;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.BusinessLayer.DataBinding.Commands;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.PresentationLayer.Plugins.OrderEntry;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace OrderEntryPanel.ViewModels
{
    /// <summary>
    /// Represents the viewmodel of the Single Order Entry payload
    /// </summary>
    public class SingleOrderEntryViewModel : RegularOrderEntryViewModel
    {
        private IList<SettingItem> marginInfoParameters;
        private bool marginInfoVisible;
        private ICommand setPriceCommand;
        private bool showMarginInfo;
        private bool isMarginInfoAllowed;
        private bool setPricesRequired;

        // Cache the settings for the symbol and use it when a user switches to that symbol
        public static IDictionary<Symbol, IList<SettingItem>> SettingsForSymbolCache { get; set; } = new Dictionary<Symbol, IList<SettingItem>>();

        /// <summary>
        /// Represents the list of margin info records available for the current symbol and account
        /// </summary>
        [Bindable("marginInfoParameters")]
        private IList<SettingItem> MarginInfoParameters
        {
            get => marginInfoParameters;
            set => SetValue(ref marginInfoParameters, value);
        }

        /// <summary>
        /// Controls whether the margin info is visible
        /// </summary>
        [Bindable("marginInfoVisible")]
        private bool MarginInfoVisible
        {
            get => marginInfoVisible;
            set => SetValue(ref marginInfoVisible, value);
        }

        /// <summary>
        /// Allows to populate Bid or Ask values to the additional setting named PriceItemId if it exists
        /// </summary>
        [Bindable("setPriceCommand")]
        public ICommand SetPriceCommand => setPriceCommand ?? (setPriceCommand = new BindingCommand(OnSetPrice));

        /// <summary>
        /// Gets or sets the list of  Trading Settings used by compound bindings for serialization/deserialization purposes
        /// </summary>
        public override IList<SettingItem> Settings
        {
            get
            {
                var settings = base.Settings;

                settings.Add(new SettingItemBoolean("marginInfoVisible", ShowMarginInfo)
                {
                    Text = loc._("Show margin info (if available)"),
                    SortIndex = 1100
                });

                return settings;
            }

            set
            {
                base.Settings = value;
                ShowMarginInfo = value.GetValueOrDefault(ShowMarginInfo, "marginInfoVisible");
            }
        }

        /// <summary>
        /// Controls whether the margin info should be visible
        /// </summary>
        [Bindable("showMarginInfo")]
        private bool ShowMarginInfo
        {
            get => showMarginInfo;
            set
            {
                SetValue(ref showMarginInfo, value);
                UpdateMarginInfoVisible();
            }
        }

        /// <summary>
        /// Controls whether the margin info is allowed
        /// </summary>
        [Bindable("marginInfoAllowed")]
        private bool IsMarginInfoAllowed
        {
            get => isMarginInfoAllowed;
            set
            {
                SetValue(ref isMarginInfoAllowed, value);
                UpdateMarginInfoVisible();
            }
        }

        /// <summary>
        /// Constructor
        /// </summary>
        public SingleOrderEntryViewModel()
        {
            ShowMarginInfo = true;
        }

        private protected override void OnPopulate(OrderEntryModel model)
        {
            base.OnPopulate(model);
            TryPopulateMarginInfo();
        }

        public override void OnTimerTick()
        {
            // Ticks during population are ignored so margin info and prices are not read from a
            // half-built state.
            if (IsPopulatingNow) return;

            base.OnTimerTick();

            TryUpdateMarginInfo();

            // Prices are applied only once both Bid and Ask have arrived; until then the flag
            // stays set and each tick checks again.
            if (setPricesRequired &&
                Symbol != null && !double.IsNaN(Symbol.Bid) && !double.IsNaN(Symbol.Ask))
            {
                setPricesRequired = false;

                // When setting PriceBehavior to ModelPrice the only Price is passed in the AdditionalParameters.
                // In order to keep it working we need to set prices only when we got them.
                if (PriceApplyingBehavior == OrderEntryPriceApplyingBehavior.MarketPrice)
                {
                    OrderType?.SetDefaultPrices(AdditionalParameters.ToArray(), GetOrderParameters());
                }

                // The model price is used once; later symbol changes fill in market prices.
                if (PriceApplyingBehavior == OrderEntryPriceApplyingBehavior.ModelPriceFirstTime)
                {
                    PriceApplyingBehavior = OrderEntryPriceApplyingBehavior.MarketPrice;
                }
            }
        }

        private protected override void OnSymbolChanged()
        {
            base.OnSymbolChanged();

            // The quantity remembered for this symbol is restored over the freshly built settings.
            if (Symbol is Symbol symbol && SettingsForSymbolCache.TryGetValue(symbol, out var cached))
            {
                AdditionalParameters?.UpdateValues(cached);
            }

            TryPopulateMarginInfo();

            // We need to set prices in the next tick, otherwise the value will be not updated by Order Entry settings view
            setPricesRequired = true;
        }

        private protected override void OnAccountChanged()
        {
            base.OnAccountChanged();
            TryPopulateMarginInfo();
        }

        private protected override void OnOrderSettingsChanged(object parameter)
        {
            base.OnOrderSettingsChanged(parameter);

            // Skip execution if the user didn't change the settings that define the order quantity
            if (BalanceCalculator != null && (!(parameter is SettingItemViewController psivc) || psivc?.SettingItem is null
                                                                                               || (psivc.SettingItem.Name != QuantityDefiningSettingName)))
                return;

            // Capture quantity value only
            var settingItem = AdditionalParameters?.GetItemByName(QuantityDefiningSettingName) ?? AdditionalParameters?.GetItemByName("Quantity");

            if (settingItem == null) return;

            // The stored item is the live setting object, not a copy, so later edits to it also
            // show up in the cache.
            SettingsForSymbolCache[Symbol] = new List<SettingItem>() { settingItem };
        }

        private void OnSetPrice(object obj)
        {
            // Works only when the command parameter is a PriceType and the order type names a
            // price item.
            if (Symbol is null || OrderType is null || (string.IsNullOrEmpty(OrderType.PriceItemId) || !(obj is PriceType priceType)))
                return;

            var price = priceType == PriceType.Bid ? Symbol.Bid : Symbol.Ask;

            if (double.IsNaN(price)) return;

            var item = AdditionalParameters.GetItemByName(OrderType.PriceItemId);
            if (item == null) return;
            item.Value = price;
        }

        private void TryPopulateMarginInfo()
        {
            var info = Symbol?.GetMarginInfo(GetOrderParameters());
            // Margin info is allowed only when the symbol returns info for the current order
            // parameters; visibility also needs the user's setting.
            IsMarginInfoAllowed = info != null;
            MarginInfoParameters = (IList<SettingItem>)info?.Parameters ?? new List<SettingItem>();
        }

        private void TryUpdateMarginInfo()
        {
            if (!MarginInfoVisible)
                return;

            var info = Symbol?.GetMarginInfo(GetOrderParameters());

            if (info?.Parameters == null)
            {
                MarginInfoParameters = new List<SettingItem>();
                return;
            }

            // Values are updated on the existing items rather than replacing the list, so the
            // bound view keeps its items; visibility is copied separately by name.
            MarginInfoParameters.UpdateValues(info.Parameters);

            foreach (var prm in MarginInfoParameters)
            {
                var uprm = info.Parameters.GetItemByName(prm.Name);
                if (uprm != null)
                {
                    prm.Visible = uprm.Visible;
                }
            }
        }

        private void UpdateMarginInfoVisible()
        {
            // Called by both setters, so visibility follows whichever of the two changes.
            MarginInfoVisible = ShowMarginInfo && IsMarginInfoAllowed;
        }
    }
}
