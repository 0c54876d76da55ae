/*
 * Drives the themes editor's HTML page. The constructor wraps each page element, addressed by an
 * id such as "proceed" or "themeSelector", in a view controller and initializes and populates it.
 * BindContext then ties those controllers' properties to named view-model properties. The theme
 * selector is disabled while edits are pending, the name box shows only for user-created themes,
 * and the apply, discard and delete buttons follow the view model's flags. A bindable "warning"
 * flag shows or hides a warning block, whose header and text Localize fills in along with the
 * captions.
 */
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.BusinessLayer.DataBinding.Converters;
using TradingPlatform.BusinessLayer.DataBinding.Mvvm;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using ThemesManagerScreen.Converters;
using static TradingPlatform.BusinessLayer.loc;

namespace ThemesManagerScreen
{
    internal class ThemesManagerView : BindableView, ILocalizable
    {
        /// <summary>
        /// Bound under the key "warning". The setter stores the value through SetValue and then
        /// shows or hides the page element with id "warning", so the page follows the flag.
        /// </summary>
        [Bindable("warning")]
        private bool IsWarningVisible
        {
            get => this.isWarningVisible;
            set
            {
                SetValue(ref this.isWarningVisible, value);
                this.browser.UpdateHtml("warning", value ? HtmlAction.Show : HtmlAction.Hide, "none");
            }
        }

        private bool isWarningVisible;

        /// <summary>
        /// This one browser is shared by every controller below, and each controller addresses its
        /// own element id in it.
        /// </summary>
        private readonly IHtmlBindable browser;
        private readonly ButtonViewController proceedButton;
        private readonly ButtonViewController closeButton;
        private readonly DropDownViewController themeSelector;
        private readonly TextBoxViewController themeNameTextBox;
        private readonly SettingItemContainerViewController themeColorsContainer;
        private readonly ButtonViewController deleteThemeButton;
        private readonly ButtonViewController saveAsNewButton;
        private readonly ButtonViewController applyButton;
        private readonly ButtonViewController discardButton;

        public ThemesManagerView(IHtmlBindable browser)
        {
            this.browser = browser;

            this.proceedButton = new ButtonViewController(this.browser, "proceed");
            this.proceedButton.Initialize();
            this.proceedButton.Populate();

            this.closeButton = new ButtonViewController(this.browser, "close");
            this.closeButton.Initialize();
            this.closeButton.Populate();

            this.themeSelector = new DropDownViewController(browser, "themeSelector");
            this.themeSelector.Initialize();
            this.themeSelector.Populate();

            this.themeNameTextBox = new TextBoxViewController(browser, "themeName", false);
            // Setting the visibility id to the text box's own element id makes the "visible"
            // binding show and hide the text box itself.
            this.themeNameTextBox.VisibilityElementId = this.themeNameTextBox.ElementId;
            this.themeNameTextBox.Initialize();
            this.themeNameTextBox.Populate();

            this.themeColorsContainer = new SettingItemContainerViewController(browser, "settings_container");
            this.themeColorsContainer.Initialize();
            this.themeColorsContainer.Populate();

            this.deleteThemeButton = new ButtonViewController(browser, "delete");
            this.deleteThemeButton.Initialize();
            this.deleteThemeButton.Populate();

            this.saveAsNewButton = new ButtonViewController(browser, "save");
            this.saveAsNewButton.Initialize();
            this.saveAsNewButton.Populate();

            this.applyButton = new ButtonViewController(browser, "apply");
            this.applyButton.Initialize();
            this.applyButton.Populate();

            this.discardButton = new ButtonViewController(browser, "discard");
            this.discardButton.Initialize();
            this.discardButton.Populate();
        }

        protected override void BindContext()
        {
            base.BindContext();

            // Binding the view to itself routes the view model's "warning" value into
            // IsWarningVisible, and the setter then updates the page.
            this.Bind(this, "warning").ApplyValue();

            this.Bind(this.proceedButton, "command", "proceedCommand").ApplyValue();
            this.Bind(this.closeButton, "command", "closeCommand").ApplyValue();
            this.Bind(this.themeSelector, "items").WithConvertor(new ThemesToComboItemsConverter());
            this.Bind(this.themeSelector, "selectedItem").WithConvertor(new ThemeToComboItemConverter());
            // The converter inverts isAnyChanges, so the user cannot switch themes while edits are
            // unapplied. For example, isAnyChanges true gives enabled false.
            this.Bind(this.themeSelector, "enabled", "isAnyChanges").WithConvertor(new ValueConverter<bool>(v => !v)).ApplyValue();
            this.Bind(this.themeNameTextBox, "text", "name");
            // The name box is visible only when a theme is selected and its Type is UserCreated. A
            // null selection or any other theme type hides it.
            this.Bind(this.themeNameTextBox, "visible", "selectedItem").WithConvertor(
                new ValueConverter<ITheme>(t => t != null && t.Type == ThemeType.UserCreated));
            this.Bind(this.themeColorsContainer, "settings");
            this.Bind(this.themeColorsContainer, "command", "changedCommand").ApplyValue();
            this.Bind(this.deleteThemeButton, "enabled", "isDeleteAllowed").ApplyValue();
            this.Bind(this.deleteThemeButton, "command", "deleteCommand").ApplyValue();
            this.Bind(this.saveAsNewButton, "command", "saveCommand").ApplyValue();
            this.Bind(this.applyButton, "enabled", "isApplyChangesAllowed").ApplyValue();
            this.Bind(this.applyButton, "command", "applyCommand").ApplyValue();
            // Discard uses the same isAnyChanges flag that the selector uses in inverted form, so
            // Discard and the selector are always in opposite enabled states.
            this.Bind(this.discardButton, "enabled", "isAnyChanges").ApplyValue();
            this.Bind(this.discardButton, "command", "discardCommand").ApplyValue();
        }

        /// <summary>
        /// Writes the warning header and text into the page as HTML, then sets the button captions
        /// and field labels through the localization lookup. The delete button gets no caption
        /// here.
        /// </summary>
        public void Localize()
        {
            this.SetWarningHeader("Reset theme colors?");
            this.SetWarningText("To use the Themes editor, all panels' color changes must be reset to the current theme's defaults. To reapply them later, you should save changes using \"Set as default\" or \"Save as Template\" per each panel");
            
            this.proceedButton.Text = _("Reset colors & proceed");
            this.closeButton.Text = _("Close editor");
            this.themeSelector.Label = _("Theme");
            this.themeNameTextBox.Label = _("Theme name");
            this.saveAsNewButton.Text = _("Save as new");
            this.applyButton.Text = _("Apply changes");
            this.discardButton.Text = _("Discard");
        }

        /// <summary>
        /// Disposes all nine controllers before the base class, which is the reverse of the order
        /// they need in order to be used.
        /// </summary>
        public override void Dispose()
        {
            this.proceedButton.Dispose();
            this.closeButton.Dispose();
            this.themeSelector.Dispose();
            this.themeNameTextBox.Dispose();
            this.themeColorsContainer.Dispose();
            this.deleteThemeButton.Dispose();
            this.saveAsNewButton.Dispose();
            this.applyButton.Dispose();
            this.discardButton.Dispose();

            base.Dispose();
        }

        /// <summary>
        /// SetHtml writes the string into the element as markup, not as plain text.
        /// </summary>
        private void SetWarningHeader(string text)
        {
            this.browser.UpdateHtml("warningHeader", HtmlAction.SetHtml, text);
        }

        private void SetWarningText(string text)
        {
            // Uses the same markup write as the header, but targets the "warningText" element.
            this.browser.UpdateHtml("warningText", HtmlAction.SetHtml, text);
        }
    }
}
