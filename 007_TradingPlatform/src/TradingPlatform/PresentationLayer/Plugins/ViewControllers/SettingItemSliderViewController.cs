/*
 * Shows a numeric setting as a slider, binding the slider's Value and LocalText to the setting's
 * Value and Text. When the setting's name equals this controller's template id, both bindings pass
 * through ToModelConvertor, which scales by 100 between the setting and the slider. Otherwise the
 * values bind unchanged. Slider changes are reported through OnValueChanged.
 */
namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers
{
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.DataBinding;

    class SettingItemSliderViewController : SettingItemViewController
    {
        private readonly SliderViewController sliderViewController;
        
        public SettingItemSliderViewController(IHtmlBindable bindedObject, SettingItem settingItem, string parentId = null)
            : base(bindedObject, settingItem, GetTemplateId(nameof(SettingItemSliderViewController)), parentId)
        {
            // The slider receives this controller's ElementId for both of its id arguments.
            this.sliderViewController = new SliderViewController(bindedObject, this.ElementId, this.ElementId);
        }

        protected override void OnInitialize()
        {
            base.OnInitialize();

            this.sliderViewController.Initialize();
        }

        protected override void BindContext()
        {
            base.BindContext();

            // The scaled binding is chosen by comparing the setting's Name with the template id
            // string.
            if (this.SettingItem.Name == GetTemplateId(nameof(SettingItemSliderViewController)))
            {
                var convertor = new ToModelConvertor();
                this.Bind(this.sliderViewController, "Value", "Value")
                    .WithConvertor(convertor)
                    .ApplyValue();

                this.Bind(this.sliderViewController, "LocalText", "Text")
                    .WithConvertor(convertor)
                    .ApplyValue();
            }
            else
            {
                // Without a converter, the setting and slider values pass through unchanged.
                this.Bind(this.sliderViewController, "Value", "Value")
                    .ApplyValue();

                this.Bind(this.sliderViewController, "LocalText", "Text")
                    .ApplyValue();
            }
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();

            this.sliderViewController.Populate();
        }

        protected override void SubscribeEvents()
        {
            base.SubscribeEvents();
            this.sliderViewController.ValueChanged += this.OnSetingChanged;
        }

        protected override void UnsubscribeEvents()
        {
            base.UnsubscribeEvents();
            this.sliderViewController.ValueChanged -= this.OnSetingChanged;
        }

        public override void Dispose()
        {
            base.Dispose();

            this.sliderViewController.Dispose();
        }

        private void OnSetingChanged(ViewController sender)
        {
            this.OnValueChanged();
        }

        /// <summary>
        /// The direction of conversion is chosen by the source type. From a SettingItemSlider the
        /// value is divided by 100 with integer division, so 250 becomes 2. From a
        /// SliderViewController it is multiplied by 100, so 3 becomes 300. Any other source passes
        /// the value through unchanged.
        /// </summary>
        private class ToModelConvertor : IBindingValueConverter
        {
            public bool TryConvert(object value, System.Type valueType, IBindableEntity source, out object convertedValue)
            {
                convertedValue = null;

                // Only ulong values are converted. Anything else, such as text, returns false with
                // a null result.
                if (!(value is ulong inputValue))
                {
                    return false;
                }

                if (source is SettingItemSlider)
                {
                    convertedValue = inputValue / 100;
                }
                else if (source is SliderViewController)
                {
                    convertedValue = inputValue * 100;
                }
                else
                {
                    convertedValue = inputValue;
                }

                return true;
            }
        }
    }
}
