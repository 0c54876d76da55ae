/*
 * Connects a history loader, a board manager and a viewer, keyed by the board ID that all three
 * share. Creating a board registers a model with the manager and queues a load ticket under the
 * same ID. When the loader reports historical data, the symbol is subscribed and the data is
 * handed to the manager. The manager's add, update, calculate and remove events are forwarded to
 * the viewer. Initialize must run before any of these events are handled, and Dispose detaches the
 * same five handlers.
 */
using System;
using TradingPlatform.BusinessLayer;
using QuoteBoardPanel.Misc;

namespace QuoteBoardPanel.Models
{
    class QBoardPlugin : IDisposable
    {
        public QHistoryLoader Loader { get; private set; }
        public QBoardManager QManager { get; private set; }
        public QBoardViewer QViewer { get; private set; }

        public QBoardPlugin(QHistoryLoader loader, QBoardManager manager, QBoardViewer viewer)
        {
            this.Loader = loader;
            this.QManager = manager;
            this.QViewer = viewer;
        }

        /// <summary>
        /// Subscribes the four manager events and the loader event. Until this runs, boards can
        /// exist in the manager without the viewer or loader reacting to them.
        /// </summary>
        internal void Initialize()
        {
            this.QManager.OnBoardAdded += this.QManager_OnBoardAdded;
            this.QManager.OnBoardUpdated += this.QManager_OnBoardUpdated;
            this.QManager.OnBoardRemoved += this.QManager_OnBoardRemoved;
            this.QManager.OnBoardCalculated += this.QManager_OnBoardCalculated;
            this.Loader.OnHistoricalDataLoaded += this.Loader_OnHistoricalDataLoaded;
        }

        private void QManager_OnBoardUpdated(QBoard qboard)
        {
            this.QViewer.ReplacePanel(qboard.Id, qboard.State, qboard.Values, qboard.HistoricalData);
        }

        /// <summary>
        /// Subscribes the loaded symbol first, then passes the data to the manager under the
        /// ticket's ID. That ID comes from the request ID given in CreateBoard or ChangeBoard.
        /// </summary>
        private void Loader_OnHistoricalDataLoaded(LoaderTicket ticket, HistoricalData historicalData)
        {
            this.Loader.Subscribe(historicalData.Symbol);
            this.QManager.SetHistoricalData(ticket.Id, historicalData);
        }

        private void QManager_OnBoardCalculated(QBoard obj)
        {
            this.QViewer.UpdateViewPanelValues(obj.Id, obj.Values, obj.HistoricalData);
        }

        /// <summary>
        /// Cleanup runs in this order: unsubscribe the symbol only if history has arrived, cancel
        /// any ticket still active for this board ID, then remove the board from the viewer.
        /// </summary>
        private void QManager_OnBoardRemoved(QBoard panel)
        {
            if (panel.HistoricalData != null)
                this.Loader.UnSubscribe(panel.HistoricalData.Symbol);

            var ticket = this.Loader.GetActiveTicket(panel.Id);
            if (ticket != null)
                this.Loader.Cancel(ticket);

            this.QViewer.RemoveBoard(panel.Id);
        }

        private void QManager_OnBoardAdded(QBoard qboard)
        {
            this.QViewer.CreateViewPanel(qboard.Id, qboard.State, qboard.Values);
        }

        /// <summary>
        /// The manager model is created before the load ticket is queued, and both use the
        /// request's ID.
        /// </summary>
        internal void CreateBoard(Request output)
        {
            this.QManager.CreateModel(output);
            this.Loader.Load(new LoaderTicket(output.ID, output.Symbol, output.Range));
        }

        /// <summary>
        /// Unknown IDs are ignored. The old board is fetched before ReplaceBoard so that its state
        /// can be compared with the new request. History is reloaded only when the symbol or the
        /// range changed. For example, the same symbol with a different range unsubscribes the old
        /// symbol and queues a new ticket. A change that keeps both symbol and range does not touch
        /// the loader.
        /// </summary>
        internal void ChangeBoard(Request output)
        {
            QBoard board = this.QManager.GetPanel(output.ID);
            if (board == null)
                return;

            this.QManager.ReplaceBoard(output);

            if (!board.State.Symbol.Equals(output.Symbol) || board.State.Range.CompareTo(output.Range) != 0)
            {
                this.Loader.UnSubscribe(board.State.Symbol);
                this.Loader.Load(new LoaderTicket(output.ID, output.Symbol, output.Range));
            }
        }

        public void Dispose()
        {
            this.QManager.OnBoardAdded -= this.QManager_OnBoardAdded;
            this.QManager.OnBoardUpdated -= this.QManager_OnBoardUpdated;
            this.QManager.OnBoardRemoved -= this.QManager_OnBoardRemoved;
            this.QManager.OnBoardCalculated -= this.QManager_OnBoardCalculated;
            this.Loader.OnHistoricalDataLoaded -= this.Loader_OnHistoricalDataLoaded;
        }

        /// <summary>
        /// Cancels every pending load before the manager removes all boards.
        /// </summary>
        internal void ClearAll()
        {
            this.Loader.CancelAll();
            this.QManager.RemoveAll();
        }
    }
}
