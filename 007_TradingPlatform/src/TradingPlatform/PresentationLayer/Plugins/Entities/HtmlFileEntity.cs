/*
 * Loads a file by HTTP GET from one configured URL and offers that URL as its only setting. Saving
 * is not supported: Save returns false with a null message, and IsValid only checks that the URL
 * is non-blank.
 */
namespace TradingPlatform.PresentationLayer.Plugins.Entities
{
    using System;
    using System.Collections.Generic;
    using System.Net.Http;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.PresentationLayer.Plugins.Loadable_entities;

    internal class HtmlFileEntity : RemoteFileEntity
    {
        private string _url;

        public override LoadableType Type => LoadableType.Html;
        private string URL
        {
            get { return _url; }
            set { _url = value; }
        }
        public override IList<SettingItem> Settings
        {
            get
            {
                return new List<SettingItem>(new SettingItem[]
                    {
                        new SettingItemString(g.qf.넄냀(), URL)
                        {
                            // The label reuses the setting name and is not passed through
                            // localisation.
                            Text = g.qf.넄냀()
                        }
                    });
            }
            set
            {
                var settingsDict = new SettingsHolder(value);
                if (settingsDict.TryGetValue(g.qf.넄냀(), out var settingItem))
                {
                    URL = (string)settingItem.Value;
                }
            }
        }

        public override IList<SettingItem> GetFileSettings(SettingItemRelation relation, int index)
        {
            return Settings;
        }

        public override bool IsValid()
        {
            return !string.IsNullOrWhiteSpace(URL);
        }

        protected override bool TryLoad(SourceType type, out byte[] result, out string message)
        {
            try
            {
                // A new HttpClient is created and disposed for each load.
                using (var httpClient = new HttpClient())
                {
                    // .Result blocks until the download finishes; failures such as a non-success
                    // status code throw and reach the catch wrapped in an AggregateException.
                    result = httpClient.GetByteArrayAsync(URL)?.Result;
                }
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
        /// <summary>
        /// Uploading to a URL is not supported, so the save always reports failure with a null
        /// message.
        /// </summary>
        protected override bool Save(byte[] value, SourceType type, out string message)
        {
            message = null;
            return false;
        }
    }
}
