/*
 * Drives a theme editor screen whose view binds to named properties and commands. Colour edits are
 * written to the application's theme service as they happen, while renames wait for Apply. Editing
 * starts behind a warning: Proceed loads the themes and the current selection, and hiding the
 * window brings the warning back and clears the selection. Standard themes are swapped for
 * temporary copies before editing, while other themes are edited in place. A baseline and a
 * working colour container are kept, and comparing them, together with the name box, drives the
 * change, apply and delete flags.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Input;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.BusinessLayer.DataBinding.Commands;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace ThemesManagerScreen
{
    internal class ThemesManagerViewModel : BindableEntity
    {
        /// <summary>
        /// True while the warning is shown; Populate does nothing in that state, and only OnProceed
        /// clears it.
        /// </summary>
        [Bindable(bindingName: "warning")]
        private bool IsWarningVisible
        {
            get
            {
                return this.isWarningVisible;
            }
            set
            {
                this.SetValue(ref this.isWarningVisible, value);
            }
        }

        [Bindable(bindingName: "items")]
        private ITheme[] AllThemes
        {
            get
            {
                return this.allThemes;
            }
            set
            {
                this.SetValue(ref this.allThemes, value);
            }
        }

        [Bindable(bindingName: "selectedItem")]
        private ITheme SelectedTheme
        {
            get
            {
                return this.selectedTheme;
            }
            set
            {
                // Returns without reloading while PopulateAction runs, because PopulateAction
                // loads the name and colours itself; it also returns when SetValue returns false.
                if (!this.SetValue(ref this.selectedTheme, value) ||
                    this.isPopulating)
                {
                    return;
                }

                this.OnSelectedThemeChanged();
            }
        }

        [Bindable(bindingName: "name")]
        private string ThemeName
        {
            get
            {
                return this.themeName;
            }
            set
            {
                if (!this.SetValue(ref this.themeName, value))
                {
                    return;
                }

                // A name edit on its own can make IsAnyChanges true.
                this.UpdateIsAnyChanges();
            }
        }

        [Bindable(bindingName: "settings")]
        private IList<SettingItem> ColorsSettings
        {
            get
            {
                return this.colorsSettings;
            }
            set
            {
                this.SetValue(ref this.colorsSettings, value);
            }
        }

        [Bindable(bindingName: "isAnyChanges")]
        public bool IsAnyChanges
        {
            get
            {
                return this.isAnyChanges;
            }
            private set
            {
                if (!this.SetValue(ref this.isAnyChanges, value))
                {
                    return;
                }

                // Apply permission follows this flag, so it is recomputed only when the flag
                // flips; code that changes the theme type must call UpdateIsApplyChangesAllowed
                // itself.
                this.UpdateIsApplyChangesAllowed();
            }
        }

        [Bindable(bindingName: "isDeleteAllowed")]
        private bool IsDeleteAllowed
        {
            get
            {
                return this.isDeleteAllowed;
            }
            set
            {
                this.SetValue(ref this.isDeleteAllowed, value);
            }
        }

        [Bindable(bindingName: "isApplyChangesAllowed")]
        private bool IsApplyChangesAllowed
        {
            get
            {
                return this.isApplyChangesAllowed;
            }
            set
            {
                this.SetValue(ref this.isApplyChangesAllowed, value);
            }
        }

        [Bindable(bindingName: "proceedCommand")]
        private ICommand ProceedCommand { get; }

        [Bindable(bindingName: "closeCommand")]
        private ICommand CloseCommand { get; }

        [Bindable(bindingName: "changedCommand")]
        private ICommand ColorChangedCommand { get; }

        [Bindable(bindingName: "deleteCommand")]
        private ICommand DeleteCommand { get; }

        [Bindable(bindingName: "saveCommand")]
        private ICommand SaveAsNewCommand { get; }

        [Bindable(bindingName: "applyCommand")]
        private ICommand ApplyCommand { get; }

        [Bindable(bindingName: "discardCommand")]
        private ICommand DiscardCommand { get; }

        /// <summary>
        /// Baseline colours taken when a theme is loaded or applied; OnDiscard writes them back
        /// into the theme, and OnSaveAsNew uses them to restore the previous custom theme.
        /// </summary>
        private IThemeColorsContainer OriginalColorsContainer
        {
            get
            {
                return this.originalColorsContainer;
            }
            set
            {
                this.originalColorsContainer = value;
                this.UpdateIsAnyChanges();
            }
        }

        /// <summary>
        /// Working colours that OnColorChanged edits; setting it republishes its Settings to the
        /// view and recomputes the change flag, so it must not be set to null.
        /// </summary>
        private IThemeColorsContainer ColorsContainer
        {
            get
            {
                return this.colorsContainer;
            }
            set
            {
                this.colorsContainer = value;
                this.ColorsSettings = this.colorsContainer.Settings;
                this.UpdateIsAnyChanges();
            }
        }

        /// <summary>
        /// onCloseAction becomes the close command; the constructor subscribes to the service's
        /// theme added and deleted events and starts with the warning shown.
        /// </summary>
        public ThemesManagerViewModel(Action<object> onCloseAction)
        {
            this.ProceedCommand = new BindingCommand(this.OnProceed);
            this.CloseCommand = new BindingCommand(onCloseAction);
            this.ColorChangedCommand = new BindingCommand(this.OnColorChanged);
            this.DeleteCommand = new BindingCommand(this.OnDelete);
            this.SaveAsNewCommand = new BindingCommand(this.OnSaveAsNew);
            this.ApplyCommand = new BindingCommand(this.OnApply);
            this.DiscardCommand = new BindingCommand(this.OnDiscard);

            Application.Instance.Themes.ThemeAdded += this.ThemesOnThemeAdded;
            Application.Instance.Themes.ThemeDeleted += this.ThemesOnThemeDeleted;

            this.IsWarningVisible = true;
        }

        /// <summary>
        /// Refreshes the screen only after the user has passed the warning; before that, loading
        /// waits for OnProceed.
        /// </summary>
        public void Populate()
        {
            if (this.IsWarningVisible)
            {
                return;
            }

            this.PopulateAction();
        }

        /// <summary>
        /// If a temporary copy is selected when the window hides, the application is switched to
        /// the available theme with the same name, so the copy stops being current. Errors are
        /// logged, and the finally block still clears the selection and restores the warning for
        /// the next opening.
        /// </summary>
        public void OnWindowHide()
        {
            try
            {
                if (this.SelectedTheme?.Type == ThemeType.Temporary)
                {
                    Application.Instance.Themes.SelectedTheme = Application.Instance.Themes.AvailableThemes
                        .FirstOrDefault(t => t.Name == this.SelectedTheme.Name);
                }
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
            finally
            {
                // Null passes through the setter, but OnSelectedThemeChanged returns at once for
                // null.
                this.SelectedTheme = null;
                this.IsWarningVisible = true;
            }
        }

        /// <summary>
        /// Loads the list, selects an editable version of the application's current theme, and then
        /// takes its name and two separate colour snapshots. isPopulating keeps the SelectedTheme
        /// setter from running OnSelectedThemeChanged during these steps and is reset in finally,
        /// even on failure.
        /// </summary>
        private void PopulateAction()
        {
            try
            {
                this.isPopulating = true;

                this.AllThemes = Application.Instance.Themes.AvailableThemes.ToArray();
                this.SelectedTheme = this.CreateTemporaryTheme(Application.Instance.Themes.SelectedTheme);

                this.ThemeName = this.SelectedTheme.Name;
                // The baseline is set first, so its flag update compares against the old working
                // colours; the next line recomputes the flag once both snapshots are in place.
                this.OriginalColorsContainer = this.SelectedTheme.GetColorsContainer();
                this.ColorsContainer = this.SelectedTheme.GetColorsContainer();

                // When a temporary copy was made, the application switches to it, so live colour
                // edits show on the copy.
                if (this.SelectedTheme?.Type == ThemeType.Temporary)
                {
                    Application.Instance.Themes.SelectedTheme = this.SelectedTheme;
                }

                this.UpdateIsDeleteAllowed();
            }
            finally
            {
                this.isPopulating = false;
            }
        }

        /// <summary>
        /// Loads before hiding the warning, because Populate skips its work while the warning is
        /// visible.
        /// </summary>
        private void OnProceed(object obj)
        {
            this.PopulateAction();
            this.IsWarningVisible = false;
        }

        /// <summary>
        /// Takes the edited setting from the item's view controller and writes only that setting
        /// into the selected theme, so the application shows the colour at once. The baseline
        /// container is left untouched, which is what makes IsAnyChanges true afterwards.
        /// </summary>
        private void OnColorChanged(object obj)
        {
            if (!(obj is SettingItemViewController itemController) ||
                itemController.SettingItem is null)
            {
                return;
            }

            var settingItem = itemController.SettingItem;

            this.ColorsContainer.Settings = new List<SettingItem>() { settingItem };
            Application.Instance.Themes.UpdateTheme(this.SelectedTheme, new ThemeParameters()
            {
                ColorsContainer = this.ColorsContainer,
            });

            this.UpdateIsAnyChanges();
        }

        /// <summary>
        /// Only custom themes can be deleted, and only after a yes in the confirmation.
        /// </summary>
        private void OnDelete(object obj)
        {
            if (this.SelectedTheme?.Type != ThemeType.Custom)
            {
                return;
            }

            Application.Instance.Notifications.ShowConfirmation(
                loc._("Are you sure you want to delete") + " '" + this.SelectedTheme.Name + "'?",
                result =>
                {
                    if (result == MessageBoxResult.No)
                    {
                        return;
                    }

                    Application.Instance.Themes.DeleteTheme(this.SelectedTheme);
                    // After deletion, the application's current theme is loaded in its place; the
                    // assignment goes through the setter, which reloads the name and colours.
                    this.SelectedTheme = this.CreateTemporaryTheme(Application.Instance.Themes.SelectedTheme);
                });
        }

        /// <summary>
        /// Opens the rename dialog with a suggested name, so 'Dark' becomes 'Dark (copy)', and
        /// ThemeRenamableEntity checks the name that is typed. The callback adds a theme with the
        /// working colours and the current theme's Urls, then selects the new theme.
        /// </summary>
        private void OnSaveAsNew(object obj)
        {
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
            {
                Name = "RenamePlugin",
                Marker = this.GetHashCode().ToString(),
                Parameters = new PluginParameters("PARAMETER", new ThemeRenamableEntity()
                    {
                        Name = this.SelectedTheme?.Name + " (" + loc._("copy") + ")"
                    })
                    .Add("TITLE", loc._("Create new color theme"))
                    .Add("TEXT", loc._("Theme name"))
                    .Add("CALLBACK", new Action<IRenamable>(r =>
                    {
                        ITheme oldTemporaryTheme = null;
                        IThemeColorsContainer oldColorContainer = null;
                        // OnColorChanged has already written colour edits into a custom theme, so
                        // its baseline is kept here to undo those edits once the copy exists.
                        if (this.SelectedTheme?.Type == ThemeType.Custom)
                        {
                            oldTemporaryTheme = this.SelectedTheme;
                            oldColorContainer = this.OriginalColorsContainer;
                        }

                        // The initializer reads the old selection's Urls before the new theme is
                        // assigned; the assignment then reloads the name and colours for the new
                        // theme.
                        this.SelectedTheme = Application.Instance.Themes.AddTheme(new ThemeParameters()
                        {
                            Name = r.Name,
                            ColorsContainer = this.ColorsContainer,
                            Urls = this.SelectedTheme.Urls
                        });

                        if (oldTemporaryTheme != null && oldColorContainer != null)
                        {
                            Application.Instance.Themes.UpdateTheme(oldTemporaryTheme, new ThemeParameters()
                            {
                                Name = oldTemporaryTheme.Name,
                                ColorsContainer = oldColorContainer,
                                Urls = oldTemporaryTheme.Urls
                            });
                        }
                    }))
            });
        }

        /// <summary>
        /// Works only on custom themes. It renames when the name box differs and refreshes the list
        /// to show the new name. It then takes fresh baseline and working snapshots, so the applied
        /// colours become the new baseline.
        /// </summary>
        private void OnApply(object obj)
        {
            if (this.SelectedTheme?.Type != ThemeType.Custom)
            {
                return;
            }

            if (this.ThemeName != this.SelectedTheme.Name)
            {
                Application.Instance.Themes.UpdateTheme(this.SelectedTheme, new ThemeParameters()
                {
                    Name = this.ThemeName,
                });

                this.UpdateAllThemes();
                this.ThemeName = this.SelectedTheme.Name;
            }

            this.OriginalColorsContainer = this.SelectedTheme.GetColorsContainer();
            this.ColorsContainer = this.SelectedTheme.GetColorsContainer();
        }

        /// <summary>
        /// After confirmation, writes the baseline colours back into the selected theme when they
        /// differ from the working ones, reloads the working copy from the theme and resets the
        /// name box.
        /// </summary>
        private void OnDiscard(object obj)
        {
            if (!this.IsAnyChanges)
            {
                return;
            }

            Application.Instance.Notifications.ShowConfirmation(
                loc._("All your changes will be discarded. Are you sure?"),
                result =>
                {
                    if (result == MessageBoxResult.No)
                    {
                        return;
                    }

                    if (this.SelectedTheme is not null)
                    {
                        if (!Equals(this.OriginalColorsContainer, this.ColorsContainer))
                        {
                            Application.Instance.Themes.UpdateTheme(this.SelectedTheme, new ThemeParameters()
                            {
                                ColorsContainer = this.OriginalColorsContainer,
                            });

                            this.ColorsContainer = this.SelectedTheme.GetColorsContainer();
                        }

                        this.ThemeName = this.SelectedTheme.Name;
                    }
                });
        }

        /// <summary>
        /// Runs when a new theme is picked outside PopulateAction. A standard theme is replaced by
        /// a temporary copy, and that assignment runs back through the setter. The result is made
        /// current in the application, and the name, the baseline colours, the working colours and
        /// both flags are reloaded.
        /// </summary>
        private void OnSelectedThemeChanged()
        {
            if (this.SelectedTheme is null)
            {
                return;
            }

            this.SelectedTheme = this.CreateTemporaryTheme(this.SelectedTheme);
            Application.Instance.Themes.SelectedTheme = this.SelectedTheme;

            this.ThemeName = this.SelectedTheme.Name;
            this.OriginalColorsContainer = this.SelectedTheme.GetColorsContainer();
            this.ColorsContainer = this.SelectedTheme.GetColorsContainer();

            this.UpdateIsDeleteAllowed();
            // Called directly because the theme type can change while IsAnyChanges stays the same.
            this.UpdateIsApplyChangesAllowed();
        }

        /// <summary>
        /// Ignored until the first load has filled AllThemes; after that, the list is read again
        /// from the service.
        /// </summary>
        private void ThemesOnThemeAdded(object sender, ThemesEventArgs e)
        {
            if (this.AllThemes == null ||
                e.Theme is not ITheme)
            {
                return;
            }

            this.UpdateAllThemes();
        }

        private void ThemesOnThemeDeleted(object sender, ThemesEventArgs e)
        {
            if (this.AllThemes == null ||
                e.Theme is not ITheme)
            {
                return;
            }

            this.UpdateAllThemes();
        }

        /// <summary>
        /// Standard themes are never edited directly: they are swapped for a temporary theme built
        /// from their parameters, while any non-standard theme is returned unchanged.
        /// </summary>
        private ITheme CreateTemporaryTheme(ITheme theme)
        {
            return theme.Type != ThemeType.Standard
                ? theme
                : Application.Instance.Themes.GetTemporaryTheme(new ThemeParameters(theme));
        }

        private void UpdateAllThemes()
        {
            this.AllThemes = Application.Instance.Themes.AvailableThemes.ToArray();
        }

        /// <summary>
        /// True when Equals finds the containers different or when the name box differs from the
        /// selected theme's name; renaming 'Mine' to 'Mine 2' with no colour edit still counts as a
        /// change.
        /// </summary>
        private void UpdateIsAnyChanges()
        {
            this.IsAnyChanges = !Equals(this.OriginalColorsContainer, this.ColorsContainer) ||
                                this.ThemeName != this.SelectedTheme?.Name;
        }

        private void UpdateIsDeleteAllowed()
        {
            this.IsDeleteAllowed = this.SelectedTheme?.Type == ThemeType.Custom;
        }

        private void UpdateIsApplyChangesAllowed()
        {
            // Apply needs both pending changes and a custom theme, matching the type check in
            // OnApply.
            this.IsApplyChangesAllowed = this.IsAnyChanges && this.SelectedTheme?.Type == ThemeType.Custom;
        }

        private IThemeColorsContainer originalColorsContainer;
        private IThemeColorsContainer colorsContainer;
        private bool isWarningVisible;

        private ITheme[] allThemes;
        private ITheme selectedTheme;
        private string themeName;
        private IList<SettingItem> colorsSettings;

        private bool isAnyChanges;
        private bool isDeleteAllowed;
        private bool isApplyChangesAllowed;

        /// <summary>
        /// Set only inside PopulateAction.
        /// </summary>
        private bool isPopulating;

        /// <summary>
        /// Passed to the rename dialog: Name holds the suggested name, and IsNameAllowed rejects
        /// any name already used by an available theme. The comparison uses ==, so only an exact,
        /// case-sensitive match is rejected.
        /// </summary>
        private class ThemeRenamableEntity : IRenamable
        {
            public string Name { get; set; }

            public bool IsNameAllowed(string s, ref string error)
            {
                if (Application.Instance.Themes.AvailableThemes.Any(t => t.Name == s))
                {
                    error = $"{loc._("Theme with name")} '{s}' {loc._("already exists")}";
                    return false;
                }

                return true;
            }
        }
    }
}
