/*
 * Edits a font setting through a family combo box, a size numeric and a bold toggle button.
 * OnInitialize fills the combo with every installed family. These are preceded by an optional
 * General entry and by the setting's own family when it is not installed. OnPopulate selects the
 * entries that match the current Font. A change to any of the three controls calls Save, which
 * writes null for General or a new Font built from the controls, then reports OnValueChanged.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Text;
using System.Linq;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers
{
    internal class SettingItemFontWriteViewController : SettingItemViewController
    {
        private ComboBoxViewController fontFamilyComboBox;
        private NumericViewController fontSizeNumeric;
        private ButtonViewController fontBoldButton;
        private const string GENERAL = "General";

        private SettingItemFont SettingItemFont => (SettingItemFont)SettingItem;

        public SettingItemFontWriteViewController(IHtmlBindable bindedObject, SettingItem settingItem, string parentId = null)
			: base(bindedObject, settingItem, SettingItemType.FontWrite, parentId)
		{
			fontFamilyComboBox = new ComboBoxViewController(bindedObject, ElementId + PostfixHtmlTagNames.COMBOBOX);
			fontSizeNumeric = new NumericViewController(bindedObject, ElementId + PostfixHtmlTagNames.NUMERIC);
			fontBoldButton = new ButtonViewController(bindedObject, ElementId + PostfixHtmlTagNames.BUTTON);
        }

		protected override void OnInitialize()
        {
			base.OnInitialize();

			fontSizeNumeric.Initialize();
            // Sizes are whole numbers from 1 to 32. They start at the minimum unless General is
            // offered, in which case they start at 11.
            fontSizeNumeric.Minimum = 1;
            fontSizeNumeric.Maximum = 32;
            fontSizeNumeric.Increment = 1;
            fontSizeNumeric.DecimalPlaces = 0;
            fontSizeNumeric.Value = fontSizeNumeric.Minimum;

            var items = new List<ComboItem>();

            if (SettingItemFont.UseGeneral)
            {
                // General is added first, so it is the entry OnPopulate picks when the item has no
                // font.
                items.Add(new ComboItem(GENERAL, GENERAL));
                fontSizeNumeric.Value = 11;
            }

			var fonts = new InstalledFontCollection();
			var fontFamilies = fonts.Families;
            
            if (SettingItem.Value != null)
            {
                var fontFamily = ((Font)SettingItem.Value).FontFamily;
                
                // A family missing from the installed list is added ahead of them, so the saved
                // font can still be selected.
                if (!fontFamilies.Contains(((Font)SettingItem.Value).FontFamily))
                {
                    items.Add(new ComboItem(fontFamily.Name, fontFamily.Name) { Tag = fontFamily });
                }
            }

			foreach (var item in fontFamilies)
            {
                items.Add(new ComboItem(item.Name, item.Name) { Tag = item }); 
            }

            fontFamilyComboBox.Initialize(); 
            fontFamilyComboBox.Items = items;
			
			fontBoldButton.Initialize();
            fontBoldButton.Behavior = ButtonViewControllerBehavior.Checkbox;
        }

		protected override void OnPopulate()
        {
			base.OnPopulate();

			fontFamilyComboBox.Populate();
			fontSizeNumeric.Populate();
			fontBoldButton.Populate();


            if (SettingItem.Value is Font font)
            {
                // The match is by exact family name. With no match, the selection becomes null.
                fontFamilyComboBox.SelectedItem = fontFamilyComboBox.Items.FirstOrDefault(a => a.Value.CompareTo(font.FontFamily.Name) == 0);
                // The size is truncated to an int, so 10.5 shows as 10 and is saved as 10 on the
                // next change.
                fontSizeNumeric.Value = (int)font.Size;
                // Bold is checked only when Style equals Bold exactly, so Bold combined with
                // Italic shows unchecked. Save writes only Regular or Bold.
                fontBoldButton.Checked = font.Style == FontStyle.Bold;
            }
            else
            {
                if (SettingItemFont.UseGeneral)
                {
                    fontFamilyComboBox.SelectedItem = fontFamilyComboBox.Items.FirstOrDefault();
                }

                // With no font, size and bold stay disabled until a change of family runs
                // UpdateEnability.
                fontSizeNumeric.Enabled = false;
                fontBoldButton.Enabled = false;
            }
        }

		protected override void UpdateEnability()
        {
			base.UpdateEnability();

			// Returns early while any child control is still null, leaving all of them untouched.
			if (fontFamilyComboBox == null || fontSizeNumeric == null || fontBoldButton == null)
			{
				return;
			}

            fontFamilyComboBox.Enabled = Enabled;
            
            // Size and bold are enabled only while the selected family is not General.
            fontSizeNumeric.Enabled = Enabled && fontFamilyComboBox.SelectedItem?.Value.ToString() != GENERAL;
            fontBoldButton.Enabled = Enabled && fontFamilyComboBox.SelectedItem?.Value.ToString() != GENERAL;
        }

		protected override void UpdateVisibility()
        {
			base.UpdateVisibility();

			if (fontFamilyComboBox == null || fontSizeNumeric == null || fontBoldButton == null)
			{
				return;
			}

			fontFamilyComboBox.Visible = Visible;
            fontSizeNumeric.Visible = Visible;
            fontBoldButton.Visible = Visible;
        }

		protected override void SubscribeEvents()
        {
			base.SubscribeEvents();

			fontFamilyComboBox.ValueChanged += fontFamilyComboBox_ViewControllerValueChanged;
			fontSizeNumeric.ValueChanged += fontSizeNumeric_ViewControllerValueChanged;
			fontBoldButton.Click += fontBoldButton_Click;
        }

		protected override void UnsubscribeEvents()
        {
			base.UnsubscribeEvents();

			fontFamilyComboBox.ValueChanged -= fontFamilyComboBox_ViewControllerValueChanged;
			fontSizeNumeric.ValueChanged -= fontSizeNumeric_ViewControllerValueChanged;
			fontBoldButton.Click -= fontBoldButton_Click;
        }

        void fontFamilyComboBox_ViewControllerValueChanged(ViewController controller)
        {
            // Enability is refreshed before saving, so switching to or from General toggles size
            // and bold at once.
            UpdateEnability();
            Save();
        }

        void fontSizeNumeric_ViewControllerValueChanged(ViewController controller)
		{
			Save();
        }

        void fontBoldButton_Click(object sender, EventArgs e)
		{
			Save();
        }

        void Save()
        {
            // Nothing is written or reported while events are suspended.
            if (SuspendEventsEnabled)
            {
                return;
            }

            if (fontFamilyComboBox.SelectedItem.Value.ToString() == GENERAL)
            {
                // General stores null, which OnPopulate later shows as the General entry when
                // UseGeneral is set.
                SettingItem.Value = null;
            }
            else
            {
                // The family comes from the item's Tag, which the General entry does not have,
                // hence the branch above.
                var fontFamily = (FontFamily)fontFamilyComboBox.SelectedItem.Tag;
				var size = (float)(decimal)fontSizeNumeric.Value;
				var style = fontBoldButton.Checked ? FontStyle.Bold : FontStyle.Regular;
				// The previous font's unit is kept. With no previous font, Pixel is used.
				var unit = (SettingItem.Value as Font)?.Unit ?? GraphicsUnit.Pixel;

				SettingItem.Value = new Font(fontFamily, size, style, unit);
            }

			OnValueChanged(null);
        }

        public override void Dispose()
        {
			base.Dispose();

			fontFamilyComboBox.Dispose();
            fontSizeNumeric.Dispose();
            fontBoldButton.Dispose();
        }
    }
}
