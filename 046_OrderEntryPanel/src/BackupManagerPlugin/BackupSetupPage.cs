/*
 * Collects the backup target path and the historical-symbols-cache choice before a backup starts.
 * LoadPage creates the controls, fills the path with a timestamped .zip name in the backup
 * settings folder, and reads the cache flag from the application settings. The owner reads
 * FilePath and IsBackupHistoricalSymbolsCache when the create button raises the next-page request.
 * The path input and the select-folder button both open the same file dialog, whose callback
 * updates the path and rechecks whether the create button is enabled.
 */
using System;
using System.IO;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace BackupManagerPlugin
{
    internal sealed class BackupSetupPage : AbstractPage
    {
        private const string ID_CREATE_BACKUP = "CreateBackup";
        private const string ID_FILEPATH = "filepath";
        private const string ID_BACKUP_HISTORY = "backupHistory";
        private const string ID_SELECT_BUTTON = "selectfolder";
        private const string ID_PATHLABEL = "path_label";

        private ButtonViewController nextButton;
        private ButtonViewController selectFolderButton;
        private HotInputViewController hotInput;
        private CheckBoxViewController backupHistoryCheckbox;
        private LabelViewController pathLabel;
        private string filePath;
        private bool isBackupHistoricalSymbolsCache;

        protected override string Template => "BackupSetupPage";
        /// <summary>
        /// The setter also updates the input's tooltip through Path.GetFullPath, so it needs
        /// hotInput to exist and the path to be non-empty; for that reason LoadPage assigns it only
        /// after creating the input.
        /// </summary>
        public string FilePath
        {
            get => filePath;
            private set
            {
                filePath = value;
                hotInput.Tooltip = Path.GetFullPath(value);
            }
        }
        public bool IsBackupHistoricalSymbolsCache
        {
            get => isBackupHistoricalSymbolsCache;
            private set
            {
                // The setter returns early only when both the field and the checkbox already
                // match. Example: if the field is false but the checkbox shows checked, setting
                // false still goes on to update the checkbox.
                if (isBackupHistoricalSymbolsCache == value && backupHistoryCheckbox.Checked == value)
                {
                    return;
                }
                isBackupHistoricalSymbolsCache = value;
                backupHistoryCheckbox.Checked = isBackupHistoricalSymbolsCache;
            }
        }

        /// <summary>
        /// This holds the untranslated key, which is translated where it is used; the create button
        /// stays disabled while the input title equals that translation.
        /// </summary>
        private readonly string DEFAULT_TITLE = loc.key("Please select file");

        public BackupSetupPage(IHtmlBindable bindedObject, string ParentID)
            : base(bindedObject, ParentID)
        { }

        public override void LoadPage()
        {
            base.LoadPage();

            nextButton = new ButtonViewController(bindedObject, ID_CREATE_BACKUP);
            nextButton.Initialize();
            nextButton.Populate();
            nextButton.Click += NextButtonViewController_Click;

            hotInput = new HotInputViewController(bindedObject, Template + ':' + ID_FILEPATH);
            hotInput.Initialize();
            hotInput.Populate();
            hotInput.Click += FileSelector_Click;

            // The title and the stored path get the same generated value, which differs from the
            // default title and so enables the create button further down.
            FilePath = hotInput.Title = GenerateFilePath();

            backupHistoryCheckbox = new CheckBoxViewController(bindedObject, Template + ':' + ID_BACKUP_HISTORY);
            backupHistoryCheckbox.Initialize();
            backupHistoryCheckbox.Populate();
            backupHistoryCheckbox.ValueChanged += BackupHistoryCheckboxOnValueChanged;

            // This comes after the checkbox is created because the setter writes to it; the stored
            // setting value is cast directly to bool.
            IsBackupHistoricalSymbolsCache = (bool)Application.Instance.Settings.GetSettingValue(nameof(IsBackupHistoricalSymbolsCache));

            selectFolderButton = new ButtonViewController(bindedObject, Template + ':' + ID_SELECT_BUTTON);
            selectFolderButton.Initialize();
            selectFolderButton.Populate();
            selectFolderButton.Click += SelectFolderButton_Click;

            pathLabel = new LabelViewController(bindedObject, Template + ':' + ID_PATHLABEL);
            pathLabel.Initialize();
            pathLabel.Populate();

            UpdateNextButtonEnability();
            Localize();
        }

        public override void UnloadPage()
        {
            DisposeInnerResouces();

            base.UnloadPage();
        }

        public override void Dispose()
        {
            DisposeInnerResouces();

            base.Dispose();
        }

        public override void Localize()
        {
            Title = loc._("Backup my settings");
            Description = loc._("Backup feature creates a file, containing all your general settings(including settings per each panel type), connection credentials, and workspaces");
            SubDescription = loc._("You may change a path for storing your backup file");

            if (BackButton != null)
            {
                BackButton.Text = loc._("Back");
            }

            if (nextButton != null)
            {
                nextButton.Text = loc._("Create Backup");
            }

            if (hotInput != null)
            {
                hotInput.DefaultTitle = loc._(DEFAULT_TITLE);
            }

            if (backupHistoryCheckbox != null)
            {
                backupHistoryCheckbox.Label = loc._("Backup historical symbols cache");
            }

            if (pathLabel != null)
            {
                pathLabel.Text = loc._("Backup to");
            }
        }

        private void NextButtonViewController_Click(object sender, EventArgs e)
        {
            RequestNextPage();
        }

        private void FileSelector_Click(object sender, EventArgs e)
        {
            SelectFile();
        }

        /// <summary>
        /// On a user toggle the checkbox already matches, so the setter returns early if the field
        /// matches too. Otherwise it stores the value and writes the same value back to the
        /// checkbox.
        /// </summary>
        private void BackupHistoryCheckboxOnValueChanged(ViewController viewController)
        {
            IsBackupHistoricalSymbolsCache = backupHistoryCheckbox.Checked;
        }

        private void SelectFolderButton_Click(object sender, EventArgs e)
        {
            SelectFile();
        }

        private void DisposeInnerResouces()
        {
            if (nextButton != null)
            {
                nextButton.Click -= NextButtonViewController_Click;
                nextButton.Dispose();
                nextButton = null;
            }

            if (hotInput != null)
            {
                hotInput.Click -= FileSelector_Click;
                hotInput.Dispose();
            }

            if (backupHistoryCheckbox != null)
            {
                backupHistoryCheckbox.ValueChanged -= BackupHistoryCheckboxOnValueChanged;
                backupHistoryCheckbox.Dispose();
            }

            if (selectFolderButton != null)
            {
                selectFolderButton.Click -= SelectFolderButton_Click;
                selectFolderButton.Dispose();
            }
        }

        /// <summary>
        /// The dialog opens in the current path's folder and suggests a new timestamp name. In the
        /// callback, an empty result puts the kept FilePath back into the input title; any other
        /// result becomes both the path and the title.
        /// </summary>
        private void SelectFile()
        {
            Application.Instance.SendCommand(new ApplicationCommandOpenFile()
            {
                Filter = "Zip files(.zip) | *.zip",
                callBack = (arg) =>
                {
                    if (string.IsNullOrEmpty(arg))
                    {
                        hotInput.Title = FilePath;
                    }
                    else
                    {
                        FilePath = hotInput.Title = arg;
                    }

                    UpdateNextButtonEnability();
                },
                extensions = new System.Collections.Generic.List<string>(new[] { ".zip" }),
                FileName = GenerateFileName(),
                InitialDirectory = Path.GetDirectoryName(FilePath),
            });
        }

        private void UpdateNextButtonEnability()
        {
            // The button is enabled whenever the input shows anything other than the translated
            // placeholder title.
            nextButton.Enabled = hotInput.Title != loc._(DEFAULT_TITLE);
        }

        private string GenerateFileName()
        {
            // hh is the 12-hour clock with no AM/PM marker, so 14:05:09 renders as 02-05-09.
            return DateTime.Now.ToString("yyyy-MM-dd hh-mm-ss");
        }

        private string GenerateFilePath()
        {
            // The same stamp, without the folder, is the dialog's suggested FileName.
            return Path.Combine(FilesHelper.PathBackupSettingsFolder, GenerateFileName() + ".zip");
        }
    }
}
