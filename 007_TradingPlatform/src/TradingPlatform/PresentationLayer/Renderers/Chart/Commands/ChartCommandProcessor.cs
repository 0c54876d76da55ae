/*
 * Runs chart commands, either at once or only after the user answers Yes to a confirmation, and
 * tracks a single long-running command at a time. Undoable commands go into a bounded history when
 * IsUndoRedoAllowed is set. Undo and Redo move a cursor through that history, skipping entries
 * that can no longer undo or redo, and a timer prunes such entries every 10 seconds. A command is
 * disposed after running unless the history or the long-running slot keeps it.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands
{
    using System;
    using System.Collections.Generic;
    using System.Threading;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Renderers.Chart;

    internal class ChartCommandProcessor : IChartCommandProcessor, IUndoRedo
    {
        /// <summary>
        /// Once a 101st entry is pushed, the oldest one is dropped.
        /// </summary>
        private const int MaxHistorySize = 100;

        private readonly object syncObject;
        private readonly UndoRedoHistory undoRedoProcessor;
        /// <summary>
        /// The first tick comes 10 seconds after construction, then every 10 seconds; Cleanup runs
        /// on a thread-pool thread, which is why the history locks.
        /// </summary>
        private readonly Timer cleanupTimer;
        private ILongRunningChartCommand longRunningCommand;
        /// <summary>
        /// Starts false, so nothing is pushed into the history until a caller enables it.
        /// </summary>
        private bool isUndoRedoAllowed;

        public ChartCommandProcessor()
        {
            syncObject = new object();
            undoRedoProcessor = new UndoRedoHistory(MaxHistorySize);
            cleanupTimer = new Timer(OnCleanupTimer, null, TimeSpan.FromSeconds(10), TimeSpan.FromSeconds(10));
        }

        private void OnCleanupTimer(object state)
        {
            undoRedoProcessor.Cleanup();
        }

        #region IUndoRedoProcessor Members

        public bool IsUndoRedoAllowed
        {
            get { return isUndoRedoAllowed; }
            set { isUndoRedoAllowed = value; }
        }

        #endregion

        #region IChartCommandProcessor Members

        public void ExecuteCommand(IChartCommand command)
        {
            // Commands that need no confirmation run now; otherwise execution moves into the
            // confirmation callback and happens only on Yes.
            if (!(command is IConfirmable confirmable && confirmable.IsConfirmationRequired))
            {
                ExecuteInternal();
            }
            else
            {
                Application.Instance.Notifications.ShowConfirmation(
                    confirmable.ConfirmationText,
                    result =>
                    {
                        if (result != MessageBoxResult.Yes)
                        {
                            return;
                        }

                        ExecuteInternal();
                    });
            }

            return;
            void ExecuteInternal()
            {
                var longRunningCommand = command as ILongRunningChartCommand;

                if (longRunningCommand != null)
                {
                    lock (syncObject)
                    {
                        // Any previous long-running command is cancelled first. If it has the same
                        // key as the new one, the return still runs the finally block, which
                        // clears the slot. Sending the same key twice therefore stops the running
                        // command and starts nothing.
                        var prevCommand = this.longRunningCommand;
                        if (prevCommand != null)
                        {
                            try
                            {
                                prevCommand.CancelExecuting(CancelReason.Unknown);
                                if (Equals(prevCommand.Key, longRunningCommand.Key))
                                {
                                    return;
                                }
                            }
                            finally
                            {
                                // The previous command is disposed unless it can still undo, since
                                // the history may still hold it.
                                if (!(prevCommand is IUndoRedo prevUndoRedo && prevUndoRedo.CanUndo()))
                                {
                                    prevCommand.Dispose();
                                }

                                this.longRunningCommand = null;
                            }
                        }

                        this.longRunningCommand = longRunningCommand;
                    }
                }

                // This check comes after the long-running swap, so a hidden or disabled
                // long-running command still cancels its predecessor and occupies the slot.
                if (!command.Visible || !command.Enabled)
                {
                    return;
                }

                try
                {
                    command.Execute();

                    if (IsUndoRedoAllowed)
                    {
                        // Once pushed, the history owns the command, and the early return skips
                        // disposal.
                        if (command is IUndoRedo undoRedo && undoRedo.CanUndo())
                        {
                            undoRedoProcessor.Push(undoRedo);
                            return;
                        }
                    }

                    // Long-running commands stay alive because the slot still refers to them.
                    if (!(command is ILongRunningChartCommand))
                    {
                        command.Dispose();
                    }
                }
                catch (Exception ex)
                {
                    // Failures are logged under the command's type name and not rethrown.
                    Core.Instance.Loggers.Log(ex, command.GetType().Name, LoggingLevel.Error);
                }
            }
        }

        public bool Cancel(CancelReason reason)
        {
            if (longRunningCommand == null)
            {
                return false;
            }

            // The slot is cleared only when the command reports that it was cancelled; a refused
            // cancel leaves it tracked.
            bool cancelled = longRunningCommand.CancelExecuting(reason);

            if (cancelled)
            {
                longRunningCommand = null;
            }

            return cancelled;
        }

        #endregion

        #region IUndoRedo Members

        public bool CanUndo()
        {
            return undoRedoProcessor.CanUndo();
        }

        public void Undo()
        {
            IUndoRedo processor;

            // TryUndo moves the cursor under the history's lock; the command's own Undo then runs
            // outside it, and failures are logged with an "Undo" prefix.
            if (!undoRedoProcessor.TryUndo(out processor))
            {
                return;
            }

            try
            {
                processor.Undo();
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex, $"{nameof(Undo)}{processor.GetType().Name}",
                    LoggingLevel.Error);
            }
        }

        public bool CanRedo()
        {
            return undoRedoProcessor.CanRedo();
        }

        public void Redo()
        {
            IUndoRedo processor;

            // Mirrors Undo: the cursor advances under the lock, and failures are logged with a
            // "Redo" prefix.
            if (!undoRedoProcessor.TryRedo(out processor))
            {
                return;
            }

            try
            {
                processor.Redo();
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex, $"{nameof(Redo)}{processor.GetType().Name}",
                    LoggingLevel.Error);
            }
        }

        #endregion

        /// <summary>
        /// currentIndex points at the last applied entry, with -1 for none; entries up to it can be
        /// undone and those after it redone.
        /// </summary>
        private class UndoRedoHistory : List<IUndoRedo>
        {
            private readonly int maxSize;
            private int currentIndex;
            private readonly object syncObject;

            public UndoRedoHistory(int maxSize)
            {
                this.maxSize = maxSize;
                currentIndex = -1;
                syncObject = new object();
            }

            public void Push(IUndoRedo item)
            {
                lock (syncObject)
                {
                    // Pushing discards the redo tail: with Count 5 and currentIndex 2,
                    // RemoveRange(3, 2) drops entries 3 and 4, and the new item lands at 3.
                    if (currentIndex + 1 < Count)
                    {
                        RemoveRange(currentIndex + 1, Count - 1 - currentIndex);
                    }

                    Add(item);
                    currentIndex++;

                    // Dropping from the front shifts every entry down, so the cursor is
                    // decremented to stay on the same item.
                    while (Count > maxSize)
                    {
                        RemoveAt(0);
                        currentIndex--;
                    }
                }
            }

            public bool CanUndo()
            {
                // Checks only the cursor range, not whether the entry itself can still undo.
                return currentIndex >= 0 && currentIndex < Count;
            }

            public bool TryUndo(out IUndoRedo item)
            {
                lock (syncObject)
                {
                    item = null;
                    // Entries that can't undo are passed over and left behind the cursor: from
                    // index 2, if entry 2 refuses and entry 1 accepts, entry 1 is returned and the
                    // cursor ends at 0. If none accept, the cursor ends at -1.
                    while (CanUndo())
                    {
                        item = this[currentIndex--];
                        if (item.CanUndo())
                        {
                            return true;
                        }
                    }

                    return false;
                }
            }

            public bool CanRedo()
            {
                return currentIndex < Count - 1;
            }

            public bool TryRedo(out IUndoRedo item)
            {
                lock (syncObject)
                {
                    item = null;
                    while (CanRedo())
                    {
                        // The pre-increment makes the cursor land on the entry that is being
                        // redone.
                        item = this[++currentIndex];
                        if (item.CanRedo())
                        {
                            return true;
                        }
                    }

                    return false;
                }
            }

            public void Cleanup()
            {
                lock (syncObject)
                {
                    for (int i = 0; i < Count; i++)
                    {
                        IUndoRedo item = this[i];

                        // Entries at or before the cursor are judged by CanUndo and those after it
                        // by CanRedo; failing entries are removed and disposed.
                        if (currentIndex >= i ? !item.CanUndo() : !item.CanRedo())
                        {
                            RemoveAndDispose(item, i);
                            // Removing at or before the cursor shifts the cursor's item down by
                            // one, and i-- rechecks the slot that the next entry moved into.
                            if (currentIndex >= i)
                            {
                                currentIndex--;
                            }

                            i--;
                        }
                    }
                }
            }

            private void RemoveAndDispose(object item, int index)
            {
                RemoveAt(index);

                IDisposable disposable = item as IDisposable;
                if (disposable == null)
                {
                    return;
                }

                disposable.Dispose();
            }
        }
    }
}
