/*
 * Reads and writes a local CSV file, either through a file dialog the application opens when the
 * source type is Manual, or directly at a remembered automatic path otherwise. Dialog results come
 * back through callbacks on small helper objects that complete a TaskCompletionSource, and the
 * calling thread blocks on that task until the callback delivers a path. Choosing a file through
 * Settings stores both the path and its folder, and the folder is handed to the file setting as
 * its default folder. IsValid always returns true; the automatic path is instead checked inside
 * TryLoad and Save.
 */
namespace TradingPlatform.PresentationLayer.Plugins.Entities
{
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Threading.Tasks;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Plugins.Loadable_entities;

    internal class LocalFileEntity : RemoteFileEntity
    {
        private const string COMMENTS_AUTO_FILE_NAME = "Comments.csv";
        protected const string _filter = "CSV Files (*.csv)|*.csv|All Files (*.*)|*.*";
        private string _autoFilePath;
        private string _autoFileFolder;

        public override LoadableType Type => LoadableType.LocalFile;
        private string AutoFilePath
        {
            get { return _autoFilePath; }
            set { _autoFilePath = value; }
        }
        /// <summary>
        /// Falls back to the output folder from FilesHelper when no folder has been set or it was
        /// set to an empty string.
        /// </summary>
        private string AutoFileFolder
        {
            get
            {
                if (string.IsNullOrEmpty(_autoFileFolder))
                {
                    return FilesHelper.PathOutputFolder;
                }
                return _autoFileFolder;
            }
            set { _autoFileFolder = value; }
        }

        public override IList<SettingItem> Settings
        {
            get
            {
                // Delegates to GetFileSettings with no relation and index 0, so both views share
                // one item layout.
                return GetFileSettings(null, 0);
            }
            set
            {
                var settingsDict = new SettingsHolder(value);

                // A chosen file goes through SetValue, which also derives the folder; an empty
                // value is ignored there.
                if (settingsDict.TryGetValue(g.qf.넄냞(), out var settingItem))
                {
                    SetValue((string)settingItem.Value);
                }

                // The folder item is applied after the file item, so an explicitly supplied folder
                // overrides the one derived from the file path.
                if (settingsDict.TryGetValue(g.qf.넄냼(), out settingItem))
                {
                    AutoFileFolder = (string)settingItem.Value;
                }
            }
        }

        /// <summary>
        /// The file item carries the current path, the given index and relation, and the remembered
        /// folder; the folder item is shown only in child rows.
        /// </summary>
        public override IList<SettingItem> GetFileSettings(SettingItemRelation relation, int index)
        {
            return new List<SettingItem>(
                    new SettingItem[]
                    {
                        new SettingItemFile(g.qf.넄냞(), AutoFilePath, g.qf.넄넄(), index++)
                        {
                            // DefaultFolder takes AutoFileFolder, which is the output folder until
                            // a file or folder has been chosen.
                            Text = loc._(g.qf.넄냮(), null, g.qf.넄냴()), DefaultFolder = AutoFileFolder, Relation = relation
                        },
                        new SettingItemString(g.qf.넄냼(), AutoFileFolder)
                        {
                            VisibilityMode = VisibilityMode.OnlyChildRow
                        },
                    });
        }
        /// <summary>
        /// Always true, so the entity can always be used for manual loading and saving.
        /// </summary>
        public override bool IsValid()
        {
            return true;
        }

        protected override bool TryLoad(SourceType type, out byte[] result, out string message)
        {
            message = null;
            try
            {
                // Manual loads ask the application to show an open-file command and wait for its
                // callback; other source types read AutoFilePath directly.
                if (type == SourceType.Manual)
                {
                    var comment = new LoadCommentFile();

                    // The TaskCompletionSource has to exist before the command is sent, because
                    // the callback completes it.
                    comment.cs = new TaskCompletionSource<string>();
                    Application.Instance.SendCommand(
                        new ApplicationCommandOpenFile
                        {
                            FileName = g.qf.넄냖(),
                            Filter = g.qf.넄넄(),
                            callBack = comment.LoadSetFileData
                        });

                    // Waits on the calling thread until the callback delivers the chosen path.
                    string filepath = comment.cs.Task.GetAwaiter().GetResult();

                    // File.ReadAllBytes throws for a null or empty path, such as when no file was
                    // chosen, and the catch turns that into a false return.
                    result = File.ReadAllBytes(filepath);
                }
                else
                {
                    // Automatic loading needs a stored path; without one an empty array and a
                    // message are returned.
                    if (string.IsNullOrEmpty(AutoFilePath))
                    {
                        result = new byte[0];
                        message = g.qf.넄냄();
                        return false;
                    }
                    result = File.ReadAllBytes(AutoFilePath);
                }
                return true;
            }
            catch (Exception exception)
            {
                // Failure returns an empty array rather than null.
                result = new byte[0];
                message = exception.Message;
                return false;
            }
        }

        protected override bool Save(byte[] value, SourceType type, out string message)
        {
            // The helper holds the bytes so the save callback can write them once a path is known.
            var comment = new SaveCommentFile(value);
            message = null;
            try
            {
                if (type == SourceType.Manual)
                {
                    comment.Cs = new TaskCompletionSource<string>();
                    Application.Instance.SendCommand(
                        new ApplicationCommandSaveFile
                        {
                            FileName = g.qf.넄냖(),
                            Filter = g.qf.넄넄(),
                            Callback = comment.SaveGetFileData
                        });

                    // The callback completes the task with an empty string once the file is
                    // written, or with a message when no path was given.
                    message = comment.Cs.Task.GetAwaiter().GetResult();
                }
                else
                {
                    if (string.IsNullOrEmpty(AutoFilePath))
                    {
                        message = g.qf.넄냄();
                        return false;
                    }
                    // Automatic mode writes the same bytes straight to the stored path,
                    // overwriting any existing file.
                    File.WriteAllBytes(AutoFilePath, comment.Value);
                }
                // Success is decided by the message: empty or null means the file was written.
                return string.IsNullOrEmpty(message);
            }
            catch (Exception ex)
            {
                message = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Ignores null or empty paths so an empty setting does not clear a previously chosen file;
        /// otherwise the folder is derived from the path.
        /// </summary>
        private void SetValue(string filePath)
        {
            if (string.IsNullOrEmpty(filePath))
            {
                return;
            }
            AutoFilePath = filePath;
            AutoFileFolder = Path.GetDirectoryName(filePath);
        }
        /// <summary>
        /// Carries the callback for the open-file command; TrySetResult ignores repeated calls once
        /// the task is completed.
        /// </summary>
        private sealed class LoadCommentFile
        {
            public TaskCompletionSource<string> cs;

            internal void LoadSetFileData(string tFilePath)
            {
                cs.TrySetResult(tFilePath);
            }
        }
        /// <summary>
        /// Holds the bytes to write until the save command returns a path.
        /// </summary>
        private sealed class SaveCommentFile
        {
            public readonly byte[] Value;
            public TaskCompletionSource<string> Cs;

            public SaveCommentFile(byte[] value)
            {
                Value = value;
            }

            /// <summary>
            /// Writes the file inside the callback, so the blocked Save call only resumes after
            /// writing has finished.
            /// </summary>
            internal void SaveGetFileData(string arg)
            {
                if (!string.IsNullOrEmpty(arg))
                {
                    File.WriteAllBytes(arg, Value);
                    Cs.SetResult(string.Empty);
                    return;
                }
                // An empty or null path yields a non-empty message, which makes Save return false.
                Cs.SetResult(g.qf.냄낯());
            }
        }
    }
}
