/*
 * Downloads a comma-separated asset list from a URL and exposes the parsed rows as a queryable
 * collection of id/name pairs.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Text.Json.Serialization;
using TradingPlatform.BusinessLayer;

namespace AlphaVantage.Net
{
    internal sealed class Asset
    {
        public string Id { get; set; }
        public string Name { get; set; }
    }

    internal sealed class Assets
    {
        public IQueryable<Asset> ReceivedAssets { get; private set; }

        public void Get(string url)
        {
            try
            {
                List<Asset> receivedAssets = new List<Asset>();

                using (var httpClient = new HttpClient())
                {
                    using (StreamReader reader = new StreamReader(httpClient.GetStreamAsync(url).Result))
                    {
                        // The first line is a header and is dropped.
                        reader.ReadLine();
                        while (!reader.EndOfStream)
                        {
                            string[] assetData = reader.ReadLine().Split(',');
                            // Blank lines and lines with fewer than two fields are skipped; extra
                            // fields are ignored, e.g. "X1, Sample Name, extra" gives Id X1 and
                            // Name Sample Name.
                            if (assetData.Length < 2) continue;
                            receivedAssets.Add(new Asset { Id = assetData[0].Trim(), Name = assetData[1].Trim() });
                        }

                        // Assigned only after the whole stream is read, so a failure part way
                        // through leaves the earlier value, which is null before the first
                        // successful Get.
                        ReceivedAssets = receivedAssets.AsQueryable();
                    }
                }
            }
            catch (Exception e)
            {
                // Errors are logged and not rethrown, so a caller sees failure only through
                // ReceivedAssets.
                Core.Instance.Loggers.Log(e);
            }
        }
    }
}
