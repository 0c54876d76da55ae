/*
 * Shows a numeric range setting by wrapping a NumberRangeViewController that shares this
 * controller's element id, and keeps it tied to the SettingItem through bindings. Initialize,
 * Populate, event wiring and Dispose each run the base step first and then forward to the inner
 * controller. BindContext picks converters by T. Int and double get dedicated converters, and any
 * other struct gets null converters. Edits in the inner controller reach the setting as
 * OnValueChanged, unless the base controller has events suspended.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.BusinessLayer.DataBinding.Converters;

namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers
{
    internal class SettingItemNumberRangeViewController<T> : SettingItemViewController where T : struct
    {
        private readonly NumberRangeViewController numberRangeViewController;
        
        public SettingItemNumberRangeViewController(IHtmlBindable bindedObject, SettingItem settingItem, string parentId = null) : base(bindedObject, settingItem, Resources.Template_NumberRange, parentId)
        {
            // The inner controller is built with this.ElementId unchanged, so it addresses the
            // same element that the NumberRange template renders for this setting.
            this.numberRangeViewController = new NumberRangeViewController(bindedObject, this.ElementId);
        }
        
        protected override void OnInitialize()
        {
            base.OnInitialize();
            this.numberRangeViewController.Initialize();
        }
        
        protected override void OnPopulate()
        {
            base.OnPopulate();
            this.numberRangeViewController.Populate();
        }
        
        protected override void BindContext()
        {
            base.BindContext();
            
            LabelBinding = this.Bind(numberRangeViewController, nameof(NumberRangeViewController.Label), nameof(SettingItem.Text)).WithConvertor(new StringToLocalizedStringConverter()).ApplyValue();
            
            // One converter instance serves Value, Minimum and Maximum, so all three are converted
            // the same way for T: IntDecimalConverter for int, DoubleDecimalConverter for double.
            var valueConverter = GetInternalValueConverter();
            this.Bind(numberRangeViewController, nameof(NumberRangeViewController.Value)).WithConvertor(valueConverter).ApplyValue();
            this.Bind(numberRangeViewController, nameof(NumberRangeViewController.Minimum)).WithConvertor(valueConverter).ApplyValue();
            this.Bind(numberRangeViewController, nameof(NumberRangeViewController.Maximum)).WithConvertor(valueConverter).ApplyValue();
            
            // Only double values carry a decimal scale, so an int range never binds
            // ValuesDecimalScale.
            if (typeof(T) == typeof(double))
                this.Bind(numberRangeViewController, "ValuesDecimalScale").ApplyValue();
            
            // ValuesRange gets its own range converter chosen by T, which is null for anything but
            // int and double.
            this.Bind(numberRangeViewController, "ValuesRange").WithConvertor(GetRangeConverter()).ApplyValue();
            
            this.Bind(numberRangeViewController, "Multiplier").ApplyValue();
            this.Bind(numberRangeViewController, "MultiplierMax").ApplyValue();
        }
        
        protected override void SubscribeEvents()
        {
            base.SubscribeEvents();
            // This is paired with the removal in UnsubscribeEvents, so a handler added here must
            // also be removed there.
            this.numberRangeViewController.ValueChanged += this.OnNumberRangeValueChanged;
        }
        
        protected override void UnsubscribeEvents()
        {
            base.UnsubscribeEvents();
            this.numberRangeViewController.ValueChanged -= this.OnNumberRangeValueChanged;
        }
        
        private void OnNumberRangeValueChanged(ViewController sender)
        {
            // While events are suspended, inner changes are dropped instead of being reported as a
            // change of the setting.
            if (this.SuspendEventsEnabled)
                return;
            
            this.OnValueChanged();
        }
        
        private static IBindingValueConverter GetRangeConverter()
        {
            if (typeof(T) == typeof(int))
                return new IntRangeDecimalRangeConverter();
            if (typeof(T) == typeof(double))
                return new DoubleRangeDecimalRangeConverter();
            return null;
        }
        
        private static IBindingValueConverter GetInternalValueConverter()
        {
            if (typeof(T) == typeof(int))
                return new IntDecimalConverter();
            if (typeof(T) == typeof(double))
                return new DoubleDecimalConverter();
            return null;
        }
        
        public override void Dispose()
        {
            // The base is disposed first, then the inner controller it wraps.
            base.Dispose();
            this.numberRangeViewController.Dispose();
        }
    }
}
