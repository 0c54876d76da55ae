/*
 * Edits an int, double or long setting through a numeric control. The public constructor picks a
 * template by T, and the protected one lets a derived controller supply its own template. The
 * inner control is a TradingNumericViewController when the item is a SettingItemNumber<T> with
 * UseTradingNumeric set, and a plain NumericViewController otherwise. Both share this controller's
 * element id. BindContext ties label, value, limits, step and multiplier to the setting item,
 * converting by T. Lifecycle calls run the base step and then the inner control, and inner edits
 * surface as OnValueChanged unless events are suspended.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.BusinessLayer.DataBinding.Converters;

namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers
{
    public partial class SettingItemNumberViewController<T> : SettingItemViewController where T : struct
    {
        private readonly NumericViewController numericViewController;
        
        public SettingItemNumberViewController(IHtmlBindable bindedObject, SettingItem settingItem, string parentId = null) : this(bindedObject, settingItem, GetTemplateName(), parentId)
        {
        }
        
        protected SettingItemNumberViewController(IHtmlBindable bindedObject, SettingItem settingItem, string templateName, string parentId = null) : base(bindedObject, settingItem, templateName, parentId)
        {
            // The pattern also fails when settingItem is not a SettingItemNumber<T> for this T,
            // for example a SettingItemNumber<int> under T = double, and that case falls back to
            // NumericViewController.
            this.numericViewController = settingItem as SettingItemNumber<T> is {UseTradingNumeric: true}
                ? new TradingNumericViewController(bindedObject, this.ElementId)
                : new NumericViewController(bindedObject, this.ElementId);
        }
        
        protected override void OnInitialize()
        {
            base.OnInitialize();
            this.numericViewController.Initialize();
        }
        
        protected override void BindContext()
        {
            base.BindContext();
            
            // One converter is shared by Value, Minimum, Maximum and Multiplier so they convert
            // alike. It is null when T is not int, double or long.
            var valueConverter = GetBindingValueConverter();
            
            LabelBinding = this.Bind(numericViewController, nameof(NumberRangeViewController.Label), nameof(SettingItem.Text)).WithConvertor(new StringToLocalizedStringConverter()).ApplyValue();
            this.Bind(numericViewController, nameof(NumericViewController.Value)).WithConvertor(valueConverter).ApplyValue();
            this.Bind(numericViewController, nameof(NumericViewController.Minimum)).WithConvertor(valueConverter).ApplyValue();
            this.Bind(numericViewController, nameof(NumericViewController.Maximum)).WithConvertor(valueConverter).ApplyValue();
            
            // DecimalPlaces is bound only for double; int and long values are never given a
            // decimal-places setting.
            if (typeof(T) == typeof(double))
                this.Bind(numericViewController, nameof(NumericViewController.DecimalPlaces)).ApplyValue();
            
            this.Bind(numericViewController, nameof(NumericViewController.Increment)).ApplyValue();
            // Multiplier updates go through SettingItemNumberUpdateFilter, so they can be held
            // back while the user is typing in the focused control.
            this.Bind(numericViewController, "Multiplier").WithConvertor(valueConverter).WithPredicate(SettingItemNumberUpdateFilter).ApplyValue();
            this.Bind(numericViewController, "MultiplierMax").ApplyValue();
            this.Bind(numericViewController, "FormatThousands").ApplyValue();
        }
        
        /// <summary>
        /// The initial value is handed straight to the inner control as a decimal, whatever T is.
        /// </summary>
        public void FocusAndContinueEditing(decimal initialValue)
        {
            this.numericViewController.FocusAndContinueEditing(initialValue);
        }
        
        protected override void OnPopulate()
        {
            base.OnPopulate();
            this.numericViewController.Populate();
        }
        
        protected override void SubscribeEvents()
        {
            base.SubscribeEvents();
            this.numericViewController.ValueChanged += this.OnNumericValueChanged;
        }
        
        protected override void UnsubscribeEvents()
        {
            base.UnsubscribeEvents();
            this.numericViewController.ValueChanged -= this.OnNumericValueChanged;
        }
        
        private void OnNumericValueChanged(ViewController sender)
        {
            if (this.SuspendEventsEnabled)
                return;
            
            this.OnValueChanged();
        }
        
        public override void Dispose()
        {
            base.Dispose();
            this.numericViewController.Dispose();
        }
        
        /// <summary>
        /// Int, double and long each map to their own template resource. Any other T yields null,
        /// which the public constructor passes on as the template name.
        /// </summary>
        private static string GetTemplateName()
        {
            if (typeof(T) == typeof(int))
                return Resources.Template_IntegerNumeric;
            if (typeof(T) == typeof(double))
                return Resources.Template_DoubleNumeric;
            if (typeof(T) == typeof(long))
                return Resources.Template_LongNumeric;
            return null;
        }
        
        private static IBindingValueConverter GetBindingValueConverter()
        {
            if (typeof(T) == typeof(int))
                return new IntDecimalConverter();
            if (typeof(T) == typeof(double))
                return new DoubleDecimalConverter();
            if (typeof(T) == typeof(long))
                return new LongDecimalConverter();
            return null;
        }
        
        /// <summary>
        /// Returns false only for a SettingItem whose ValueChangingReason is Gui while the numeric
        /// control has focus. For example, reason Gui with focus gives false, and reason Gui
        /// without focus gives true. Any other reason, or a target that is not a SettingItem, also
        /// gives true.
        /// </summary>
        private bool SettingItemNumberUpdateFilter(IBindableEntity target)
        {
            return target is not SettingItem {ValueChangingReason: SettingItemValueChangingReason.Gui} || !this.numericViewController.IsFocused;
        }
    }
}
