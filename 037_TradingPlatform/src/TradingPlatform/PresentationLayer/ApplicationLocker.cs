/*
 * Locks the application after a period without input, or on demand, by opening a lock plugin that
 * calls back to unlock. A timer polls for idleness and Lock forces a lock. Both go through
 * TryLock, which shares the isLocked and isChecking flags, and Dispose stops the timer.
 */
using System;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer
{
    internal sealed class ApplicationLocker : IDisposable
    {
        private readonly System.Threading.Timer lockTimer;
        private bool isChecking;
        private bool isLocked;

        public ApplicationLocker()
        {
            // The first check runs 50 seconds after construction, then every 60 seconds.
            this.lockTimer = new System.Threading.Timer(this.OnTimerTick, null, TimeSpan.FromSeconds(50), TimeSpan.FromSeconds(60));
        }

        internal void Lock()
        {
            this.TryLock(true);
        }

        public void Dispose()
        {
            this.lockTimer.Dispose();
        }

        private void OnTimerTick(object state)
        {
            this.TryLock(false);
        }

        private void TryLock(bool force = false)
        {
            if (this.isLocked)
            {
                return;
            }
            if (this.isChecking)
            {
                return;
            }
            // With no PIN set, locking is off for both the timer and Lock.
            if (string.IsNullOrEmpty(Application.Instance.SettingsManager.ApplicationLockPIN))
            {
                return;
            }
            try
            {
                this.isChecking = true;
                // The GetLastInputTime value is read as milliseconds and compared with the timeout
                // in minutes; with a 5 minute timeout, the lock triggers once it exceeds 300000
                // ms.
                if (force || TimeSpan.FromMilliseconds(Application.Instance.GetLastInputTime()) > TimeSpan.FromMinutes(Application.Instance.SettingsManager.ApplicationLockTimeoutMin))
                {
                    // This is set before the command is sent so later ticks return early; only
                    // OnUnlocked, handed to the plugin, clears it.
                    this.isLocked = true;
                    Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
                    {
                        Name = a.bt.냙(),
                        Parameters = new PluginParameters()
                            .Add(a.bt.넅(), (Action)this.OnUnlocked),
                        CommandCallback = plugin =>
                        {
                            // Wait until the plugin window is loaded and then show it as modal
                            Task.Delay(3000).ContinueWith(task =>
                            {
                                if (plugin.Window != null && plugin.Window.IsVisibleNative)
                                {
                                    plugin.Window.ShowModal();
                                }
                            });
                        }
                    });
                }

            }
            catch (Exception ex)
            {
                // Errors are logged, not rethrown, so a timer tick does not raise them.
                Core.Instance.Loggers.Log(ex);
            }
            finally
            {
                // Resetting in finally keeps a failed check from blocking later ones.
                this.isChecking = false;
            }
        }

        private void OnUnlocked()
        {
            this.isLocked = false;
        }
    }
}
