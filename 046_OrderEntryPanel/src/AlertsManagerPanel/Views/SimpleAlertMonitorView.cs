/*
 * Builds the extra HTML controls of the simple alert editor and binds them to the data context.
 * The constructor creates each control against an element name in the browser, then calls
 * Initialize and Populate on it. BindContext links the controls' properties to context properties
 * by name. Because each enabled state uses the same flag as its check box, the notification text
 * box and the sound-path button follow their check boxes. Dispose releases every control and
 * detaches the button's click handler.
 */
using System;
using AlertsManagerPanel.ViewModel;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace AlertsManagerPanel.Views
{
    public partial class SimpleAlertMonitorView : AlertMonitorView
    {
        private readonly SettingItemContainerViewController settingsContainer;

        private readonly CheckBoxViewController notificationCheckBox;
        private readonly TextBoxViewController notificationTextBox;

        private readonly CheckBoxViewController playSoundCheckBox;
        private readonly ButtonViewController  soundPathButton;

        public SimpleAlertMonitorView(IHtmlBindable browser) : base(browser)
        {
            // The string argument names the browser element the controller attaches to; the other
            // controls follow the same pattern.
            settingsContainer = new SettingItemContainerViewController(browser, "templates");
            settingsContainer.Initialize();
            settingsContainer.Populate();

            notificationCheckBox = new CheckBoxViewController(browser, "notification");
            notificationCheckBox.Initialize();
            notificationCheckBox.Populate();

            notificationTextBox = new TextBoxViewController(browser, "notificationText", false);
            notificationTextBox.Initialize();
            notificationTextBox.Populate();

            playSoundCheckBox = new CheckBoxViewController(browser, "playSound");
            playSoundCheckBox.Initialize();
            playSoundCheckBox.Populate();

            soundPathButton = new ButtonViewController(browser, "soundPath");
            soundPathButton.Initialize();
            soundPathButton.Populate();
            soundPathButton.Click += SoundPathButtonOnClick;
        }

        protected override void BindContext()
        {
            base.BindContext();

            // ApplyValue pushes the context's current value to the control right away, so the
            // control does not wait for a first change notification to show it.
            this.Bind(settingsContainer, "settings")
                .ApplyValue();

            this.Bind(settingsContainer, "command", "changedCommand")
                .ApplyValue();

            this.Bind(notificationCheckBox, "checked", "isSendNotificationEnabled")
                .ApplyValue();

            this.Bind(notificationTextBox, "text", "notificationText")
                .ApplyValue();

            // Bound to the same flag as the notification check box, so the text box is editable
            // only while notifications are on.
            this.Bind(notificationTextBox, "enabled", "isSendNotificationEnabled")
                .ApplyValue();

            this.Bind(playSoundCheckBox, "checked", "isPlaySoundEnabled")
                .ApplyValue();

            this.Bind(soundPathButton, "text", "soundPath")
                .ApplyValue();

            // Bound to the same flag as the play-sound check box, so a sound file can be chosen
            // only while sound is on.
            this.Bind(soundPathButton, "enabled", "isPlaySoundEnabled")
                .ApplyValue();
        }

        public override void Localize()
        {
            base.Localize();

            notificationCheckBox.Label = loc._("Send notification");
            playSoundCheckBox.Label = loc._("Play sound");
        }

        public override void Dispose()
        {
            base.Dispose();

            settingsContainer.Dispose();
            notificationCheckBox.Dispose();
            notificationTextBox.Dispose();
            playSoundCheckBox.Dispose();
            soundPathButton.Dispose();

            soundPathButton.Click -= SoundPathButtonOnClick;
        }

        /// <summary>
        /// A null or empty path keeps the button's current text, for example when no file was
        /// chosen, so the previous path stays on screen.
        /// </summary>
        private void ApplySoundPath(string arg) => soundPathButton.Text = String.IsNullOrEmpty(arg) ? soundPathButton.Text : arg;
    }
}
