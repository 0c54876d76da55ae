/*
 * Represents one cached history folder: the hash that identifies it, its path on disk, and the ids
 * of the runs currently using it.
 */
using System;
using System.Collections.Generic;
using System.IO;
using TradingPlatform.BusinessLayer;

namespace BacktestOptimizePanel.Model
{
    internal sealed class HistoryCacheItem
    {
        public int Hash { get; set; }

        public string Path { get; set; }

        public HashSet<string> Usages { get; set; }

        public HistoryCacheItem()
        {
            Usages = new HashSet<string>();
        }

        /// <summary>
        /// Deletes the folder with all its contents; any exception, such as for a missing folder,
        /// is logged instead of thrown.
        /// </summary>
        public void Remove()
        {
            try
            {
                Directory.Delete(Path, true);
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }
    }
}
