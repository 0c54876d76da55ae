namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers.Settings
{
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.DataBinding;
    using TradingPlatform.BusinessLayer.DataBinding.Converters;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

    /// <summary>
    ///     Represents UI element with CheckBox.
    /// </summary>
    internal class SettingItemCheckBoxViewController : SettingItemViewController
    {
        /// <summary>
        /// The checkbox shares this controller's ElementId, so it targets the same element.
        /// </summary>
        private readonly CheckBoxViewController checkBox;

        /// <summary>
        /// Initializes a new instance of the <see cref="SettingItemCheckBoxViewController"/> class.
        /// </summary>
        /// <param name="bindedObject">Html context.</param>
        /// <param name="settingItem">Setting item object.</param>
        /// <param name="elementType">UI element type.</param>
        /// <param name="parentId">Parent id.</param>
        public SettingItemCheckBoxViewController(IHtmlBindable bindedObject, SettingItem settingItem, string elementType, string parentId = null)
            : base(bindedObject, settingItem, elementType, parentId)
        {
            this.checkBox = new CheckBoxViewController(bindedObject, this.ElementId);
        }

        /// <summary>
        /// Initializes controller.
        /// </summary>
        protected override void OnInitialize()
        {
            base.OnInitialize();

            this.checkBox.Initialize();
        }

        /// <summary>
        /// Label and checked state come entirely from bindings; the change handler only raises the
        /// notification.
        /// </summary>
        protected override void BindContext()
        {
            base.BindContext();

            // Label
            this.LabelBinding = this.Bind(this.checkBox, g.qf.냶냙(), g.qf.냶냲())
                .WithConvertor(new StringToLocalizedStringConverter())
                .ApplyValue();

            // Checked
            this.Bind(this.checkBox, g.qf.냞냼(), g.qf.낰냮()).ApplyValue();
        }

        /// <summary>
        /// Populates view.
        /// </summary>
        protected override void OnPopulate()
        {
            base.OnPopulate();
            this.checkBox.Populate();
        }

        /// <summary>
        /// Subscribes to controller events.
        /// </summary>
        protected override void SubscribeEvents()
        {
            base.SubscribeEvents();
            this.checkBox.ValueChanged += OnCheckBoxValueChanged;
        }

        /// <summary>
        /// Unsubscribes from controller events.
        /// </summary>
        protected override void UnsubscribeEvents()
        {
            base.UnsubscribeEvents();
            this.checkBox.ValueChanged -= OnCheckBoxValueChanged;
        }

        /// <summary>
        /// Updated value in binded object by click on item.
        /// </summary>
        /// <param name="sender">Sender.</param>
        private void OnCheckBoxValueChanged(ViewController sender)
        {
            // The bound value is assumed already written by the binding, so only the notification
            // is raised here.
            this.OnValueChanged(null);
        }

        /// <summary>
        /// Updates enability of UI element.
        /// </summary>
        protected override void UpdateEnability()
        {
            // The base is not called; only the checkbox follows the Enabled state. The null check
            // covers calls made before construction finishes.
            if (this.checkBox != null)
            {
                this.checkBox.Enabled = this.Enabled;
            }
        }    

        /// <summary>
        /// Dispose controller.
        /// </summary>
        public override void Dispose()
        {
            base.Dispose();
            this.checkBox.Dispose();
        }
    }
}
