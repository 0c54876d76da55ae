/*
 * Edits a period setting through a PeriodViewController on this controller's element id. The
 * item's ExcludedPeriods are passed on when the item is a SettingItemPeriod. BindContext binds the
 * localized label and the period value. Lifecycle calls run the base step and then the inner
 * control, and each inner value change is forwarded as OnValueChanged.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.BusinessLayer.DataBinding.Converters;

namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers
{
    internal class SettingItemPeriodViewController : SettingItemViewController
    {
        private SettingItemPeriod settingItemPeriod;
        private readonly PeriodViewController periodViewController;
        
        public SettingItemPeriodViewController(IHtmlBindable bindedObject, SettingItem settingItem, string parentId = null) : base(bindedObject, settingItem, Resources.Template_PeriodViewController, parentId)
        {
            // For an item of another type, settingItemPeriod is null, so null is passed as the
            // excluded periods.
            this.settingItemPeriod = settingItem as SettingItemPeriod;
            this.periodViewController = new PeriodViewController(bindedObject, this.ElementId, this.settingItemPeriod?.ExcludedPeriods);
        }
        
        protected override void OnInitialize()
        {
            base.OnInitialize();
            this.periodViewController.Initialize();
        }
        
        protected override void BindContext()
        {
            base.BindContext();
            
            LabelBinding = this.Bind(this.periodViewController, nameof(PeriodViewController.Label), nameof(SettingItem.Text)).WithConvertor(new StringToLocalizedStringConverter()).ApplyValue();
            // This pairs the control's Value with the item property named Type, just as the label
            // binding pairs Label with Text.
            this.Bind(this.periodViewController, "Value", "Type").ApplyValue();
        }
        
        protected override void OnPopulate()
        {
            base.OnPopulate();
            this.periodViewController.Populate();
        }
        
        protected override void SubscribeEvents()
        {
            base.SubscribeEvents();
            // This is removed again in UnsubscribeEvents, so the two must stay in step.
            this.periodViewController.ValueChanged += this.OnPeriodValueChanged;
        }
        
        protected override void UnsubscribeEvents()
        {
            base.UnsubscribeEvents();
            this.periodViewController.ValueChanged -= this.OnPeriodValueChanged;
        }
        
        private void OnPeriodValueChanged(ViewController sender)
        {
            this.OnValueChanged();
        }
        
        public override void Dispose()
        {
            base.Dispose();
            this.settingItemPeriod = null;
            // The null-conditional call skips disposal when the inner control is null.
            this.periodViewController?.Dispose();
        }
    }
}
