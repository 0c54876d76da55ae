/*
 * Edits a file-path setting with a browse button and an optional checkbox. The button, or a custom
 * event on the checkbox image, sends an open-file command whose callback is SetFile. SetFile
 * stores the chosen path, made relative when it lies inside DefaultFolder, and raises
 * OnValueChanged. UpdateFile refreshes the displayed file name and the checked style of the
 * checkbox image from the item after each change. When WithCheckBox is false, the element gets the
 * disabled class and checkbox changes are stored but not reported.
 */
using TradingPlatform.BusinessLayer;
using System;
using System.IO;
using FluentFTP.Helpers;

namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers
{
    internal class SettingItemFileViewController : SettingItemViewController
    {
        private readonly CheckBoxViewController settingItemFileCheckBox;
        private readonly ButtonViewController settingItemFileButton;
        private readonly SettingItemFile settingItemFile;

        public SettingItemFileViewController(IHtmlBindable bindedObject, SettingItem settingItem, string parentId = null)
            : base(bindedObject, settingItem, SettingItemType.File, parentId)
        {
            settingItemFile = (SettingItemFile)settingItem;
            settingItemFileCheckBox = new CheckBoxViewController(BindedObject, ElementId + "_checkbox");
            settingItemFileButton = new ButtonViewController(BindedObject, ElementId + PostfixHtmlTagNames.EDIT_BUTTON + Pictures.HtmlIdSuffixes.Button);
        }

        protected override void OnInitialize()
        {
            base.OnInitialize();

            settingItemFileCheckBox.Initialize();
            // The label is blanked at initialization, and OnPopulate later sets it to the item's
            // Text.
            settingItemFileCheckBox.Label = string.Empty;

            settingItemFileButton.Initialize();
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();

            settingItemFileCheckBox.Populate();
            settingItemFileCheckBox.Visible = settingItemFile.WithCheckBox;
            settingItemFileCheckBox.Checked = settingItemFile.Checked;
            settingItemFileCheckBox.Label = settingItemFile.Text;

            BindedObject.UpdateHtml(ElementId + PostfixHtmlTagNames.LABEL_SPAN, HtmlAction.SetInnerHtml, settingItemFile.Text);
            
			// The disabled class is removed only when the item has a checkbox, so a file setting
			// without one is styled as disabled.
			BindedObject.UpdateHtml(ElementId ?? String.Empty, 
									settingItemFile.WithCheckBox ? HtmlAction.RemoveClass : HtmlAction.AddClass, 
									HtmlTagCustomClasses.DISABLED);

            UpdateFile();
            return;
        }

        /// <summary>
        /// Clicking the checkbox image opens the file dialog just like the button does. The event
        /// id and data are ignored.
        /// </summary>
        private void SettingItemFileCheckBox_CustomEvent(string eventId, object data)
        {
            SettingItemFileButton_Click(null, null);
        }

        protected override void SubscribeEvents()
        {
            base.SubscribeEvents();

            settingItemFileCheckBox.ValueChanged += SettingItemFileCheckBox_ValueChanged;
            settingItemFileButton.Click += SettingItemFileButton_Click;

            BindedObject.AddEventHandler(ElementId + PostfixHtmlTagNames.CHECKBOX_IMG, Constants.CUSTOM_EVENT, SettingItemFileCheckBox_CustomEvent, true);
        }

        protected override void UnsubscribeEvents()
        {
            base.UnsubscribeEvents();

            settingItemFileCheckBox.ValueChanged -= SettingItemFileCheckBox_ValueChanged;
            settingItemFileButton.Click -= SettingItemFileButton_Click;

            BindedObject.RemoveEventHandler(ElementId + PostfixHtmlTagNames.CHECKBOX_IMG, Constants.CUSTOM_EVENT, SettingItemFileCheckBox_CustomEvent);
        }

        private void SettingItemFileCheckBox_ValueChanged(ViewController controller)
        {
            // The item's Checked is updated even when WithCheckBox is false, but only a
            // checkbox-enabled item reports the change.
            settingItemFile.Checked = settingItemFileCheckBox.Checked;
            UpdateFile();

            if (settingItemFile.WithCheckBox)
            {
                OnValueChanged(null);
            }
        }

        private void SettingItemFileButton_Click(object sender, EventArgs e)
        {
            // The dialog opens in DefaultFolder and filters by the item's Filter, and the chosen
            // path is handed to SetFile.
            Application.Instance.SendCommand(new ApplicationCommandOpenFile { Filter = settingItemFile.Filter, callBack = SetFile, InitialDirectory = settingItemFile.DefaultFolder });
        }

        private void SetFile(string file)
        {
            // Paths that do not name an existing file are ignored and raise no change.
            if (System.IO.File.Exists(file))
            {
                // Trailing separators are trimmed so the prefix test works. For example, folder
                // C:\Data\ becomes C:\Data, and file C:\Data\img.png then matches
                // case-insensitively with a separator at index 7, so the stored value becomes
                // img.png.
                var folder = settingItemFile.DefaultFolder?.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar);
                // The separator check keeps C:\Data2\img.png from being cut as if it were inside
                // C:\Data.
                if (!string.IsNullOrEmpty(folder) && file.Length > folder.Length && file.StartsWithCI(folder)
                    && (file[folder.Length] == Path.DirectorySeparatorChar || file[folder.Length] == Path.AltDirectorySeparatorChar))
                {
                    file = file.Substring(folder.Length + 1);
                }
                settingItemFile.Value = file;
                UpdateFile();
                OnValueChanged(null);
            }
        }

        public override void Dispose()
        {
            // Here the child controls are disposed before the base, the reverse of the order used
            // by the other setting controllers in these files.
            settingItemFileCheckBox.Dispose();
            settingItemFileButton.Dispose();

            base.Dispose();
        }

        private void UpdateFile()
        {
            var name = string.Empty;
            // Only the file name part is shown, so a stored relative path and an absolute path
            // both display as img.png.
            var filePath = (string)settingItemFile.Value;

            if (!string.IsNullOrEmpty(filePath))
            {
                name = Path.GetFileName(filePath);
            }

            BindedObject.UpdateHtml(ElementId + PostfixHtmlTagNames.EDITBOX_TEXT, HtmlAction.SetInnerHtml, name);

			// Without a checkbox the checked style is always removed, whatever Checked holds.
			if (settingItemFile.WithCheckBox)
			{
				BindedObject.UpdateHtml(ElementId + PostfixHtmlTagNames.CHECKBOX_IMG, (settingItemFile.Checked ? HtmlAction.AddClass : HtmlAction.RemoveClass), HtmlTagCustomClasses.CHECKED);
			}
			else
			{
				BindedObject.UpdateHtml(ElementId + PostfixHtmlTagNames.CHECKBOX_IMG, HtmlAction.RemoveClass, HtmlTagCustomClasses.CHECKED);
			}
		}
    }
}
