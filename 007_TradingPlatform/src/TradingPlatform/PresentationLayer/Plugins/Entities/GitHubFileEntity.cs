/*
 * Reads and writes one file in a GitHub repository through Octokit, addressed by owner,
 * repository, branch and path, and authorised with a token. Settings exposes six items and its
 * setter copies back whichever are present; IsValid requires all six to be non-blank, including
 * the commit message that Save needs. Each call creates a new GitHubClient identified by the
 * application's name and blocks on Octokit's asynchronous calls. Save first looks the file up to
 * obtain its SHA, then updates it when one is found or creates it otherwise, and both load and
 * save report errors as a false return carrying the exception's message.
 */
namespace TradingPlatform.PresentationLayer.Plugins.Entities
{
    using System;
    using System.Collections.Generic;
    using System.Text;
    using Octokit;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Plugins.Loadable_entities;

    internal class GitHubFileEntity : RemoteFileEntity
    {
        private string _owner;
        private string _repository;
        private string _filePath;
        private string _branch;
        private string _commitMessage;
        private string _token;

        /// <summary>
        /// The branding application name is sent as the product header that GitHub's API expects on
        /// each request.
        /// </summary>
        private string AppName => TradingPlatform.PresentationLayer.Plugins.Application.Instance.BrandingInformation.ApplicationName;
        public override LoadableType Type => LoadableType.GitHub;

        /// <summary>
        /// A new list is built on every read, so edits to the returned items take effect only when
        /// assigned back through the setter.
        /// </summary>
        public override IList<SettingItem> Settings
        {
            get
            {
                return new List<SettingItem>(new SettingItem[]
                    {
                        new SettingItemString(g.qf.넄낷(), _owner)
                        {
                            Text = loc._(g.qf.넄냂(), null, g.qf.넄낤())
                        },
                        new SettingItemString(g.qf.넄냭(), _repository)
                        {
                            Text = loc._(g.qf.넄너(), null, g.qf.넄낤())
                        },
                        new SettingItemString(g.qf.넄난(), _branch)
                        {
                            Text = loc._(g.qf.넄냣(), null, g.qf.넄낤())
                        },
                        new SettingItemString(g.qf.넄넎(), _filePath)
                        {
                            Text = loc._(g.qf.넄납(), null, g.qf.넄낤())
                        },
                        new SettingItemPassword(g.qf.넄냤(), new PasswordHolder(_token, true, g.qf.냐()))
                        {
                            Text = loc._(g.qf.넄냡(), null, g.qf.넄낤())
                        },
                        new SettingItemString(g.qf.넄낙(), _commitMessage)
                        {
                            Text = loc._(g.qf.넄낗(), null, g.qf.넄낤())
                        }
                    });
                }
            set
            {
                // Items are matched by name; any item absent from the list leaves the
                // corresponding field as it was.
                var settingsDict = new SettingsHolder(value);

                if (settingsDict.TryGetValue(g.qf.넄낷(), out var settingItem))
                {
                    _owner = (string)settingItem.Value;
                }

                if (settingsDict.TryGetValue(g.qf.넄냭(), out settingItem))
                {
                    _repository = (string)settingItem.Value;
                }

                if (settingsDict.TryGetValue(g.qf.넄난(), out settingItem))
                {
                    _branch = (string)settingItem.Value;
                }

                if (settingsDict.TryGetValue(g.qf.넄넎(), out settingItem))
                {
                    _filePath = (string)settingItem.Value;
                }

                if (settingsDict.TryGetValue(g.qf.넄냤(), out settingItem))
                {
                    // The token arrives wrapped in a PasswordHolder, so its Password is unwrapped
                    // rather than cast to string.
                    _token = ((PasswordHolder)settingItem.Value).Password;
                }

                if (settingsDict.TryGetValue(g.qf.넄낙(), out settingItem))
                {
                    _commitMessage = (string)settingItem.Value;
                }
            }
        }

        public override IList<SettingItem> GetFileSettings(SettingItemRelation relation, int index)
        {
            return Settings;
        }

        public override bool IsValid()
        {
            return !string.IsNullOrWhiteSpace(_owner) &&
                   !string.IsNullOrWhiteSpace(_repository) &&
                   !string.IsNullOrWhiteSpace(_branch) &&
                   !string.IsNullOrWhiteSpace(_filePath) &&
                   !string.IsNullOrWhiteSpace(_token) &&
                   !string.IsNullOrWhiteSpace(_commitMessage);
        }
        /// <summary>
        /// Loads the file's raw bytes from the configured branch; the token is applied on every
        /// request.
        /// </summary>
        protected override bool TryLoad(SourceType type, out byte[] result, out string message)
        {
            try
            {
                var client = new GitHubClient(new ProductHeaderValue(AppName)) { Credentials = new Credentials(_token) };
                // GetRawContentByRef fetches the file's raw content at the given branch rather
                // than a JSON description of it.
                var getTask = client.Repository.Content.GetRawContentByRef(_owner, _repository, _filePath, _branch);

                // GetAwaiter().GetResult() blocks until the request completes and rethrows the
                // original exception, such as NotFoundException for a missing file, which the
                // catch below turns into the message.
                var data = getTask.GetAwaiter().GetResult();
                // An empty file is treated as a failure in the same way as a missing response.
                if (data == null || data.Length == 0)
                {
                    result = null;
                    message = g.qf.넄냕();
                    return false;
                }
                result = data;
                message = null;
                return true;
            }
            catch (Exception e)
            {
                result = null;
                message = e.Message;
                return false;
            }
        }

        protected override bool Save(byte[] value, SourceType type, out string message)
        {
            // Message stays null on success; only the catch sets it.
            message = null;
            try
            {
                var client = new GitHubClient(new ProductHeaderValue(AppName)) { Credentials = new Credentials(_token) };
                var exists = true;
                string sha = null;
                try
                {
                    // The first entry's Sha identifies the current version of the file, which
                    // GitHub requires in order to update an existing file.
                    var content = client.Repository.Content.GetAllContentsByRef(_owner, _repository, _filePath, _branch);
                    var res = content.GetAwaiter().GetResult();
                    if (res is { Count: > 0 })
                        sha = res[0].Sha;
                }
                catch (NotFoundException)
                {
                    // A missing file raises NotFoundException, which turns the save into a create
                    // instead of a failure; any other lookup error reaches the outer catch.
                    exists = false;
                }
                // The bytes are decoded as UTF-8 text because the create and update request types
                // take string content.
                var sb = Encoding.UTF8.GetString(value);
                
                // If the lookup succeeded but yielded no SHA, for example an empty listing, the
                // code falls through to creating the file.
                if (exists && sha != null)
                {
                    var updateRequest = new UpdateFileRequest(_commitMessage, sb, sha, _branch);
                    var updateTask = client.Repository.Content.UpdateFile(_owner, _repository, _filePath, updateRequest);
                    updateTask.GetAwaiter().GetResult();
                }
                else
                {
                    var createRequest = new CreateFileRequest(_commitMessage, sb, _branch);
                    var createTask = client.Repository.Content.CreateFile(_owner, _repository, _filePath, createRequest);
                    createTask.GetAwaiter().GetResult();
                }

                // Reaching here means the update or create call finished without throwing.
                return true;
            }
            catch (Exception e)
            {
                message = e.Message;
                return false;
            }
        }
    }
}
