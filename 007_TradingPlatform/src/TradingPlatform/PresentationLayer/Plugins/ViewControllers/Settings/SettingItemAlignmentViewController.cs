/*
 * Shows an alignment setting as three buttons tagged Left, Center and Right that behave as a radio
 * group, plus a label with the item text. Clicking a button checks it, unchecks the other two,
 * stores its tag as the setting value and raises the value-changed notification. Populate checks
 * the button whose tag equals the current value, or leaves all three unchecked when the value is
 * Unknown. The click handlers are attached in OnInitialize rather than in SubscribeEvents.
 */
namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers.Settings
{
    using System.Linq;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Utils;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

    /// <summary>
    ///     Represents ViewController of an alignment setting item.
    /// </summary>
    internal class SettingItemAlignmentViewController : SettingItemViewController
    {
        /// <summary>
        /// The buttons are listed in Left, Center, Right order; each button's Tag holds the
        /// NativeAlignment that becomes the setting value.
        /// </summary>
        private System.Collections.Generic.List<ButtonViewController> alignmentButtons;
        private LabelViewController label;

        public SettingItemAlignmentViewController(IHtmlBindable bindedObject, TradingPlatform.BusinessLayer.SettingItem settingItem, string parentId = null)
            : base(bindedObject, settingItem, g.qf.냖냗(), parentId)
        {
            this.alignmentButtons = new System.Collections.Generic.List<ButtonViewController>
            {
                new ButtonViewController(bindedObject, ElementId + g.qf.냖냿()) { Tag = NativeAlignment.Left },
                new ButtonViewController(bindedObject, ElementId + g.qf.냖낫()) { Tag = NativeAlignment.Center },
                new ButtonViewController(bindedObject, ElementId + g.qf.냖넊()) { Tag = NativeAlignment.Right }
            };

            // The label uses ElementId without a suffix.
            this.label = new LabelViewController(bindedObject, ElementId);
        }

        private void OnAlignmentButtonClick(object sender, System.EventArgs e)
        {
            var clickedButton = (ButtonViewController)sender;
            clickedButton.Checked = true;

            // uncheck others
            foreach (var item in this.alignmentButtons)
            {
                // The cast to object makes this an identity comparison, so only the clicked
                // instance stays checked.
                if ((object)item != sender)
                {
                    item.Checked = false;
                }
            }

            // The Tag is unboxed back to NativeAlignment and becomes the new value.
            this.SettingItem.Value = (NativeAlignment)clickedButton.Tag;         
            this.OnValueChanged(null);
        }

        protected override void OnInitialize()
        {
            base.OnInitialize();
            this.label.Initialize();

            foreach (var button in this.alignmentButtons)
            {
                button.Initialize();
                // The click handlers are attached once, here, rather than in SubscribeEvents.
                button.Click += OnAlignmentButtonClick;
            }
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();
            this.label.Text = this.SettingItem.Text;

            // Direct unbox of the value. For example, Center checks the second button, while
            // Unknown leaves every button unchecked.
            var t = (NativeAlignment)this.SettingItem.Value;
            if (t != NativeAlignment.Unknown)
            {
                this.alignmentButtons.FirstOrDefault(button => (NativeAlignment)button.Tag == t).Checked = true;
            }
        }

        public override void Dispose()
        {
            foreach (var button in this.alignmentButtons)
            {
                button.Dispose();
            }

            base.Dispose();
        }

        protected override void UpdateEnability()
        {
            // Base is not called here; only the three buttons follow Enabled.
            foreach (var button in alignmentButtons)
            {
                button.Enabled = Enabled;
            }
        }
    }
}
