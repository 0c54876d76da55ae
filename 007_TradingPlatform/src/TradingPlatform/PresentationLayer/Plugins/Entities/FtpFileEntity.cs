/*
 * Reads and writes a single file on an FTP server through FluentFTP, using a host, remote path,
 * user name and password that are exchanged with the settings UI as a list of setting items. The
 * Settings getter builds four items from the stored values, and the setter copies back whichever
 * items are present, so the entity round-trips its own configuration. TryLoad and Save each open a
 * fresh connection with those credentials, move the whole file as one byte array and disconnect,
 * reporting failure through a false return and a message rather than by throwing. IsValid requires
 * all four values to be non-blank.
 */
namespace TradingPlatform.PresentationLayer.Plugins.Entities
{
    using System;
    using System.Collections.Generic;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Plugins.Loadable_entities;
    using global::FluentFTP;

    internal class FtpFileEntity : RemoteFileEntity
    {
        /// <summary>
        /// Backing fields for the connection settings; they stay null until the Settings setter
        /// supplies matching items.
        /// </summary>
        private string _host;
        private string _filePath;
        private string _userName;
        private string _password;
        public override LoadableType Type => LoadableType.Ftp;
        private string Host
        {
            get { return _host; }
            set { _host = value; }
        }
        private string FilePath
        {
            get { return _filePath; }
            set { _filePath = value; }
        }
        private string UserName
        {
            get { return _userName; }
            set { _userName = value; }
        }
        private string Password
        {
            get { return _password; }
            set { _password = value; }
        }

        /// <summary>
        /// Null or empty content is rejected before any connection is made, so an empty upload
        /// never reaches the server.
        /// </summary>
        protected override bool Save(byte[] value, SourceType type, out string message)
        {
            if (value == null || value.Length == 0)
            {
                message = g.qf.냼나();
                return false;
            }
            try
            {
                // A new client is created per call, so no connection is kept between Save and
                // TryLoad.
                var client = new FtpClient(Host);
                client.Credentials = new System.Net.NetworkCredential(UserName, Password);
                client.Connect();

                using (var stream = new System.IO.MemoryStream())
                {
                    // Overwrite replaces an existing remote file, and the final true argument lets
                    // FluentFTP create missing remote directories; the remote path is a constant
                    // prefix followed by FilePath.
                    FtpStatus result = client.UploadBytes(value, g.qf.냎냮() + FilePath, FtpRemoteExists.Overwrite, true);

                    message = null;
                    var status = true;
                    // Only Failed and Skipped count as failure; Success leaves status true and
                    // message null.
                    switch (result)
                    {
                        case FtpStatus.Failed:
                            message = g.qf.냼넍() + FilePath + g.qf.냼냅() + Host + g.qf.냼낞();
                            status = false;
                            break;
                        case FtpStatus.Skipped:
                            message = g.qf.냼넍() + FilePath + g.qf.냼냅() + Host + g.qf.냼낮();
                            status = false;
                            break;
                    }
                    client.Disconnect();
                    client.Dispose();
                    return status;
                }
            }
            catch (Exception exception)
            {
                // Any connection, authentication or transfer exception becomes the message with a
                // false return.
                message = exception.Message;
                return false;
            }
        }

        protected override bool TryLoad(SourceType type, out byte[] result, out string message)
        {
            result = null;
            try
            {
                var client = new FtpClient(Host);
                client.Credentials = new System.Net.NetworkCredential(UserName, Password);
                client.Connect();

                // DownloadBytes fills result with the whole remote file and reports whether the
                // transfer succeeded.
                bool success = client.DownloadBytes(out result, FilePath);

                message = null;
                var status = true;
                if (!success)
                {
                    message = g.qf.넄낿() + FilePath + g.qf.넄낒() + Host;
                    status = false;
                }

                // The received length is compared with the size the server reports; for example
                // 1024 reported but 1000 received marks the load as failed, and this message
                // replaces the one set above.
                if (client.GetFileSize(FilePath) != result.Length)
                {
                    message = g.qf.넄낭() + FilePath + g.qf.넄낒() + Host + g.qf.넄넌();
                    status = false;
                }
                client.Disconnect();
                client.Dispose();
                return status;
            }
            catch (Exception exception)
            {
                message = exception.Message;
                return false;
            }
        }

        /// <summary>
        /// All four connection values must be non-blank; whitespace-only values count as missing.
        /// </summary>
        public override bool IsValid()
        {
            return !string.IsNullOrWhiteSpace(Host) &&
                   !string.IsNullOrWhiteSpace(UserName) &&
                   !string.IsNullOrWhiteSpace(Password) &&
                   !string.IsNullOrWhiteSpace(FilePath);
        }

        /// <summary>
        /// A new list is built on every read, so editing the returned items changes nothing until
        /// the list is assigned back through the setter.
        /// </summary>
        public override IList<SettingItem> Settings
        {
            get
            {
                return new List<SettingItem>(
                    new SettingItem[]
                    {
                        new SettingItemString(g.qf.넄냶(), this.Host)
                        {
                            Text = loc._(g.qf.넄냶(), null, g.qf.넄냎())
                        },
                        new SettingItemString(g.qf.넄낰(), this.UserName)
                        {
                            Text = loc._(g.qf.넄낣(), null, g.qf.넄냎())
                        },
                        new SettingItemPassword(g.qf.넄냯(), new PasswordHolder(this.Password, true, g.qf.냐()))
                        {
                            Text = loc._(g.qf.넄냯(), null, g.qf.넄냎())
                        },
                        new SettingItemString(g.qf.넄냬(), this.FilePath)
                        {
                            Text = loc._(g.qf.넄납(), null, g.qf.넄냎())
                        }
                    });
            }
            set
            {
                // Items are looked up by name; a missing item leaves the current value unchanged,
                // so a partial list updates only what it contains.
                var settingsDict = new SettingsHolder(value);

                if (settingsDict.TryGetValue(g.qf.넄냶(), out var settingItem))
                {
                    Host = (string)settingItem.Value;
                }
                if (settingsDict.TryGetValue(g.qf.넄냬(), out settingItem))
                {
                    FilePath = (string)settingItem.Value;
                }
                if (settingsDict.TryGetValue(g.qf.넄낰(), out settingItem))
                {
                    UserName = (string)settingItem.Value;
                }
                if (settingsDict.TryGetValue(g.qf.넄냯(), out settingItem))
                {
                    // The password item carries a PasswordHolder rather than a string, so its
                    // Password is unwrapped here.
                    Password = ((PasswordHolder)settingItem.Value).Password;
                }
            }
        }

        /// <summary>
        /// Relation and index are ignored; the same four items as Settings are returned.
        /// </summary>
        public override IList<SettingItem> GetFileSettings(SettingItemRelation relation, int index)
        {
            return Settings;
        }
    }
}
