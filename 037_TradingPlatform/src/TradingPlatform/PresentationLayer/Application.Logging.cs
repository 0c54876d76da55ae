/*
 * Clears the application's cache folders. ClearCache finds connected or connecting connections.
 * With none, it clears in the background at once. Otherwise it asks the user and, on Yes,
 * disconnects them, clears, then reconnects each one on its own task. OnClearTemporaryDirectories
 * clears the temp, history and volume analysis folders, keeping the incoming data folder inside
 * temp. ClearDirectory deletes subfolders before files and logs each failure without stopping.
 */
using System;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer
{
    /// <summary>
    /// Application instance
    /// </summary>
    public partial class Application
    {
        #region Methods

        /// <summary>
        /// Clears cache folders, reconnecting active connections around the cleanup
        /// </summary>
        public void ClearCache()
        {
            try
            {
                // The snapshot is taken with ToList before the dialog opens, so the same
                // connections are disconnected and reconnected even if their states change
                // meanwhile.
                var activeConnections = Core.Instance.Connections.All
                    .Where(c => c.State == ConnectionState.Connected || c.State == ConnectionState.Connecting)
                    .ToList();

                // With nothing connected no confirmation is asked and nothing is reconnected
                // afterwards.
                if (activeConnections.Count == 0)
                {
                    Task.Factory.StartNew(OnClearTemporaryDirectories);
                }
                else
                {
                    var parameters = new MessageBoxParameters()
                    {
                        Message = loc._(Strings.ClearCacheConfirmation, null, Constants.MessageBoxLocalizationGroup),
                        Buttons = MessageBoxButton.YesNo,
                        AllowShowNextTime = false,
                        NotShowNextTime = false
                    };
                    parameters.Callback = result =>
                    {
                        // Any answer other than Yes leaves both the cache and the connections
                        // untouched.
                        if (result != MessageBoxResult.Yes)
                        {
                            return;
                        }

                        // The long-running task keeps the disconnect, the file deletion and the
                        // start of the reconnects out of the message box callback.
                        Task.Factory.StartNew(() =>
                        {
                            foreach (var connection in activeConnections)
                            {
                                // Connections are disconnected before the folders are cleared and
                                // reconnected only after the clearing has finished.
                                connection.Disconnect();
                            }

                            OnClearTemporaryDirectories();

                            foreach (var connection in activeConnections)
                            {
                                // Each reconnect gets its own task, so a slow or failing
                                // connection does not hold up the others; connect errors are only
                                // logged.
                                Task.Factory.StartNew(() =>
                                {
                                    try
                                    {
                                        connection.Connect();
                                    }
                                    catch (Exception ex)
                                    {
                                        Core.Instance.Loggers.Log(ex);
                                    }
                                });
                            }
                        }, TaskCreationOptions.LongRunning);
                    };
                    Instance.Notifications.ShowMessageBox(parameters);
                }
            }
            catch (Exception exception)
            {
                // This catch only covers the code run directly here; failures inside the
                // background tasks are logged there or not at all.
                Core.Instance.Loggers.Log(exception);
            }
        }

        /// <summary>
        /// Clear temporary directories
        /// </summary>
        private void OnClearTemporaryDirectories()
        {
            Core.Instance.Loggers.Log(Strings.ClearingTemporatyDirectories, LoggingLevel.System);
            // The incoming data folder inside temp is passed as the skip path, so it and its
            // contents survive while everything else in temp is removed.
            ClearDirectory(Const.TEMP_PATH, new[] {Path.Combine(Const.TEMP_PATH, Constants.IncomeDataDirectory)});
            ClearDirectory(Const.HISTORY_PATH);
            ClearDirectory(Const.VOLUME_ANALYSIS_PATH);
            Core.Instance.Loggers.Log(Strings.TemporatyDirectoriesCleared, LoggingLevel.System);
            
        }

        private void ClearDirectory(string directory, params string[] skipDirectory)
        {
            try
            {
                if (Directory.Exists(directory))
                {
                    // Except compares the strings as GetDirectories returns them with the
                    // Path.Combine result. A skip entry therefore works only when written the same
                    // way.
                    var directories = Directory.GetDirectories(directory).Except(skipDirectory);
                    foreach (var d in directories)
                    {
                        try
                        {
                            // Recursive delete; a locked folder is logged and the loop moves on to
                            // the next one.
                            Directory.Delete(d, true);
                        }
                        catch (Exception ex)
                        {
                            Core.Instance.Loggers.Log(ex);
                        }
                    }
                    // Top-level files go after the subfolders; the root folder itself is kept.
                    var files = Directory.GetFiles(directory);
                    foreach (var f in files)
                    {
                        try
                        {
                            File.Delete(f);
                        }
                        catch (Exception ex)
                        {
                            Core.Instance.Loggers.Log(ex);
                        }
                    }
                }
            }
            catch (Exception exception)
            {
                Core.Instance.Loggers.Log(exception);
            }
        }
        #endregion
    }
}
