/*
 * Mirrors the parent account's open positions onto every active dependency account by placing and
 * closing market orders until each parent position has one linked dependency position of the same
 * side and a scaled quantity. Platform PositionAdded and PositionRemoved events record a compact
 * state per parent position and request a synchronization pass. Requests are folded through two
 * interlocked flags, so at most one background loop runs at a time and requests arriving mid-pass
 * trigger one more pass. Each pass snapshots the parent positions once and processes dependencies
 * in parallel, keeping a per-dependency LinksCollection of parent-to-dependency position IDs.
 * Every order step blocks on a PositionWaiter until the expected position change is seen or a
 * timeout expires.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using LocalCopyTradingPanel.BusinessLayer.Synchronization;
using LocalCopyTradingPanel.Misc.Extensions;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;

namespace LocalCopyTradingPanel.BusinessLayer.Algorithms
{
    internal class PositionCopyTradingAlgorithm : CopyTradingAlgorithm
    {
        /// <summary>
        /// Claim flag for the synchronization loop: 1 while a loop task owns the slot, 0 otherwise.
        /// It is only changed through Interlocked calls.
        /// </summary>
        private int isSynchronizing;

        /// <summary>
        /// Set to 1 by every synchronization request and consumed (swapped back to 0) by the loop,
        /// so any number of requests during a running pass collapse into a single extra pass.
        /// </summary>
        private int pendingSynchronization;

        /// <summary>
        /// One LinksCollection per dependency, created lazily by GetLinksCollection; it holds the
        /// parent position ID to dependency position ID pairs that the steps of
        /// SynchronizeDependency read and update.
        /// </summary>
        private readonly ConcurrentDictionary<LocalCopyTradingDependency, LinksCollection> linkedPositions;
        /// <summary>
        /// Last seen symbol, side and quantity per parent position ID, used only to drop repeated
        /// PositionAdded events that carry no change.
        /// </summary>
        private readonly ConcurrentDictionary<string, PositionState> parentPositionStates;

        /// <summary>
        /// Upper bound for each blocking wait after an order or close request; on expiry the pass
        /// only logs and continues with the next step.
        /// </summary>
        private static readonly TimeSpan POSITION_WAIT_TIMEOUT = TimeSpan.FromSeconds(5);

        public PositionCopyTradingAlgorithm(ICopyTradingBotContext context) : base(context)
        {
            this.linkedPositions = new ConcurrentDictionary<LocalCopyTradingDependency, LinksCollection>();
            this.parentPositionStates = new ConcurrentDictionary<string, PositionState>();
        }

        /// <summary>
        /// Subscriptions are kept for the object's whole lifetime and removed in Dispose; the
        /// handlers themselves check IsActive, so events arriving while inactive are ignored.
        /// </summary>
        public override void Initialize()
        {
            base.Initialize();
            Core.Instance.PositionAdded += CoreOnPositionAdded;
            Core.Instance.PositionRemoved += CoreOnPositionRemoved;
        }

        public override void OnActiveChanged()
        {
            base.OnActiveChanged();
            if (this.Context.IsActive)
            {
                const string message = "All positions will be synchronized. Are you sure you want to continue?";
                // The confirmation result arrives through the callback, so this method returns
                // before the user answers and synchronization starts only from the callback.
                Application.Instance.Notifications.ShowConfirmation(message, result =>
                {
                    // Closing the dialog (None), Cancel and No are all treated as a refusal and
                    // ask the base class to deactivate instead of synchronizing.
                    if (result is MessageBoxResult.None or MessageBoxResult.Cancel or MessageBoxResult.No)
                    {
                        this.OnDeactivationRequired();
                        return;
                    }

                    this.ScheduleSynchronization();
                });
                return;
            }

            // clear linked positions when extension is disabled
            foreach (var links in this.linkedPositions.Values)
            {
                links.Clear();
            }
            // Clearing the stored states means that after the next activation the first
            // PositionAdded event for every parent position counts as a change and schedules a
            // pass.
            this.parentPositionStates.Clear();
        }

        public override void Dispose()
        {
            base.Dispose();
            Core.Instance.PositionAdded -= this.CoreOnPositionAdded;
            Core.Instance.PositionRemoved -= this.CoreOnPositionRemoved;

            // Links are disposed and then removed, so a LinksCollection is not reused after
            // Dispose; GetLinksCollection would create a fresh one if a pass were still running.
            foreach (var links in this.linkedPositions.Values)
            {
                links.Dispose();
            }
            this.linkedPositions.Clear();
        }

        // MARK: Event Handlers

        private void CoreOnPositionAdded(Position position)
        {
            // Events while inactive are dropped entirely, without updating parentPositionStates.
            if (!this.Context.IsActive)
            {
                return;
            }

            if (!this.Context.IsRelatedTradingObject(position))
            {
                return;
            }

            // PositionState is a record struct, so == compares symbol ID, side and quantity by
            // value; an event with all three unchanged returns before any synchronization is
            // scheduled.
            var state = PositionState.From(position);
            if (this.parentPositionStates.TryGetValue(position.Id, out var oldState) && oldState == state)
            {
                // Platform may fire this event multiple times with the same symbol, side and quantity
                return;
            }
            // The state is stored before scheduling, so a second identical event arriving during
            // the pass is already filtered out.
            this.parentPositionStates[position.Id] = state;

            this.Logger.DebugLog(this.Context.ToString(), $"Position added/updated: {position}");
            this.ScheduleSynchronization();
        }

        private void CoreOnPositionRemoved(Position position)
        {
            if (!this.Context.IsActive)
            {
                return;
            }

            if (!this.Context.IsRelatedTradingObject(position))
            {
                return;
            }

            // Removing the state lets a later PositionAdded with the same ID and values count as a
            // change again.
            this.parentPositionStates.TryRemove(position.Id, out _);

            this.Logger.DebugLog(this.Context.ToString(), $"Position removed: {position}");
            this.ScheduleSynchronization();
        }

        // MARK: - Synchronization

        private void ScheduleSynchronization()
        {
            // The pending flag is raised before trying to claim the slot, so a loop that is just
            // finishing sees it either in its while check or in its finally re-check.
            Interlocked.Exchange(ref this.pendingSynchronization, 1);

            // Try to claim the synchronization slot atomically.
            // If already running, the running loop will pick up the pending flag.
            if (Interlocked.CompareExchange(ref this.isSynchronizing, 1, 0) != 0)
            {
                return;
            }

            // The pass runs on a thread-pool thread because it blocks on order round trips and
            // waits of up to the timeout per step.
            Task.Run(this.SynchronizationLoop);
        }

        private void SynchronizationLoop()
        {
            try
            {
                // Each iteration consumes the pending flag before synchronizing, so requests made
                // during Synchronize set it again and cause exactly one more iteration.
                while (Interlocked.Exchange(ref this.pendingSynchronization, 0) == 1)
                {
                    // On deactivation the loop stops; the pending flag has already been consumed
                    // by the while check, so no extra pass is scheduled from the finally block for
                    // that request.
                    if (!this.Context.IsActive)
                    {
                        break;
                    }

                    this.Synchronize();
                }
            }
            finally
            {
                // The slot is released first and the pending flag re-checked afterwards; the
                // opposite order could lose a request made between the last while check and the
                // release.
                Interlocked.Exchange(ref this.isSynchronizing, 0);

                // Race window: a concurrent ScheduleSynchronization may have set
                // pendingSynchronization = 1 but saw isSynchronizing = 1 and skipped.
                // Re-check and restart if needed.
                if (Interlocked.Exchange(ref this.pendingSynchronization, 0) == 1)
                {
                    this.ScheduleSynchronization();
                }
            }
        }

        private void Synchronize()
        {
            this.Logger.LogTrading(this.ParentConnection?.Name, "Position synchronization started...");
            try
            {
                // One snapshot of parent positions is shared by all dependencies, so every
                // dependency is aligned against the same parent state during a pass.
                var parentPositions = this.GetParentPositions();

                // Dependencies are synchronized concurrently; SynchronizeDependency catches its
                // own exceptions, so a failure on one dependency does not stop the others.
                Parallel.ForEach(this.Context.ActiveDependencies, ParallelOptions, dependency =>
                {
                    this.SynchronizeDependency(dependency, parentPositions);
                });
            }
            catch (Exception ex)
            {
                // Only exceptions escaping outside the per-dependency handler reach here; the
                // completion message is logged in either case.
                this.Logger.LogError(this.ParentConnection?.Name, ex.GetMessageRecursive());
            }
            this.Logger.LogTrading(this.ParentConnection?.Name, "Position synchronization completed");
        }

        private void SynchronizeDependency(LocalCopyTradingDependency dependency, IReadOnlyList<Position> parentPositions)
        {
            try
            {
                this.Logger.DebugLog(dependency.ToString(), "Begin position synchronization");

                var links = this.GetLinksCollection(dependency);
                // Parent IDs go into a set so the stale-link check in step 1 is a constant-time
                // lookup per link.
                var parentIds = new HashSet<string>(parentPositions.Select(p => p.Id));

                // Step 1: Remove stale links (parent position removed — close linked dependency position)
                foreach (var (parentId, dependencyId) in links.All)
                {
                    // A link is stale only when its parent ID is absent from this pass's snapshot;
                    // links to parents still present are handled in step 2.
                    if (parentIds.Contains(parentId))
                    {
                        continue;
                    }

                    var depPosition = this.FindPositionById(dependency, dependencyId);
                    if (depPosition is not null)
                    {
                        var qty = depPosition.Quantity;
                        // Dependency positions below the minimum lot cannot be closed by an order,
                        // but the link is still removed below, so such a remainder becomes
                        // unlinked and step 3 skips it for the same reason.
                        if (qty >= depPosition.Symbol.MinLot)
                        {
                            this.Logger.DebugLog(dependency.ToString(), $"Parent position {parentId} removed. Closing linked dependency position {dependencyId} (qty = {depPosition.Symbol.FormatQuantity(qty)})...");
                            this.ClosePositionAndWait(dependency, depPosition, qty);
                        }
                    }

                    // The link is removed even when the dependency position was not found or the
                    // close timed out, so a parent ID never stays linked after it disappears.
                    links.Unlink(parentId, dependencyId);
                }

                // Step 2: Process each parent position
                foreach (var parentPosition in parentPositions)
                {
                    // Parent symbols are mapped to the dependency connection's symbol; without a
                    // mapping the parent position is skipped and any existing link is left
                    // untouched, so step 3 does not close its linked position.
                    if (!dependency.TryFindSimilarSymbol(parentPosition.Symbol, out var symbol, nameof(this.SynchronizeDependency)))
                    {
                        this.Logger.DebugLog(dependency.ToString(), $"Can't find mapped symbol for {parentPosition.Symbol}");
                        continue;
                    }

                    // The parent quantity is compared with the dependency symbol's minimum lot; a
                    // skipped parent keeps its existing link, so step 3 leaves the linked
                    // dependency position open.
                    if (parentPosition.Quantity < symbol.MinLot)
                    {
                        this.Logger.DebugLog(dependency.ToString(), $"Parent quantity for {parentPosition.Id} is {symbol.FormatQuantity(parentPosition.Quantity)}. Skipping.");
                        continue;
                    }

                    // Computed once per parent and reused by adoption, opening, reversal and the
                    // quantity delta below.
                    var requiredQuantity = this.CalculateRequiredQuantity(parentPosition, dependency, symbol);

                    // Step 2a: Check if already linked
                    if (!links.TryGetDirect(parentPosition.Id, out var depPositionId))
                    {
                        // Step 2b: Adopt an existing unlinked dependency position on the same side and symbol
                        var adoptedPosition = this.TryAdoptPosition(dependency, links, parentPosition, symbol, requiredQuantity);
                        // Adoption is tried before opening so that positions already present on
                        // the dependency account are reused rather than duplicated.
                        if (adoptedPosition is null)
                        {
                            // Step 2c: Open linked position
                            this.OpenLinkedPosition(dependency, links, parentPositions, parentPosition, symbol, requiredQuantity);
                            continue;
                        }

                        // An adopted position is already linked by TryAdoptPosition and falls
                        // through to step 2d, which checks its side and corrects its quantity like
                        // any linked position.
                        depPositionId = adoptedPosition.Id;
                    }

                    // Step 2d: Linked position exists — check side and synchronize quantity
                    var depPosition = this.FindPositionById(dependency, depPositionId);
                    if (depPosition is not null)
                    {
                        var currentQuantity = depPosition.Quantity;

                        // A reversal closes the whole dependency position, removes the link and
                        // opens a new position of the required quantity on the parent's side,
                        // instead of placing one order of the combined size.
                        if (depPosition.Side != parentPosition.Side)
                        {
                            // Side mismatch — reverse and close old position
                            this.Logger.DebugLog(dependency.ToString(), $"Side mismatch: parent {parentPosition.Id} is {parentPosition.Side}, linked {depPositionId} is {depPosition.Side}. Reversing...");

                            // close old position on wrong side
                            if (currentQuantity >= symbol.MinLot)
                            {
                                this.ClosePositionAndWait(dependency, depPosition, currentQuantity);
                            }

                            links.Unlink(parentPosition.Id, depPositionId);

                            // open new position on correct side
                            this.OpenLinkedPosition(dependency, links, parentPositions, parentPosition, symbol, requiredQuantity);
                            continue;
                        }

                        // Delta is required minus current: required 1.0 and current 0.6 give +0.4,
                        // which adds to the position on the parent's side; required 0.3 and
                        // current 1.0 give -0.7, which closes 0.7. Any delta strictly between
                        // -MinLot and +MinLot leaves the position as it is.
                        var delta = requiredQuantity - currentQuantity;
                        this.Logger.DebugLog(dependency.ToString(), $"Linked position found: {parentPosition.Id} → {depPositionId}. " +
                            $"Required = {symbol.FormatQuantity(requiredQuantity)}, " +
                            $"Current = {symbol.FormatQuantity(currentQuantity)}, " +
                            $"Delta = {symbol.FormatQuantity(delta)}");

                        if (delta >= symbol.MinLot)
                        {
                            this.PlaceMarketOrderAndWait(dependency, symbol, parentPosition.Side, delta);
                        }
                        else if (delta <= -symbol.MinLot)
                        {
                            // A negative delta is reduced through ClosePositionAndWait, which
                            // chooses between a partial close and an opposing order.
                            this.ClosePositionAndWait(dependency, depPosition, Math.Abs(delta));
                        }
                    }
                    else
                    {
                        // Linked position no longer exists — remove link, open new one
                        this.Logger.DebugLog(dependency.ToString(), $"Linked dependency position {depPositionId} no longer exists. Re-opening...");
                        // The link is removed before reopening so that OpenLinkedPosition can link
                        // the new position ID to the same parent.
                        links.Unlink(parentPosition.Id, depPositionId);
                        this.OpenLinkedPosition(dependency, links, parentPositions, parentPosition, symbol, requiredQuantity);
                    }
                }

                // Step 3: Close unlinked positions on dependency account (side-blind)
                foreach (var depPosition in this.GetDependencyPositions(dependency))
                {
                    // Step 3 runs after step 2, so positions adopted or opened in this pass are
                    // already linked and are kept; every other dependency position on any symbol
                    // or side is closed.
                    if (links.ContainsReverse(depPosition.Id))
                    {
                        continue;
                    }

                    var qty = depPosition.Quantity;
                    // Positions below the minimum lot are left in place because no close order can
                    // be sent for them.
                    if (qty < depPosition.Symbol.MinLot)
                    {
                        continue;
                    }

                    this.Logger.DebugLog(dependency.ToString(), $"Dependency position {depPosition.Id} is not linked to any parent position. Closing (qty = {depPosition.Symbol.FormatQuantity(qty)})...");
                    this.ClosePositionAndWait(dependency, depPosition, qty);
                }

                this.Logger.DebugLog(dependency.ToString(), "End position synchronization");
            }
            catch (Exception ex)
            {
                this.Logger.LogError(dependency.ToString(), ex.GetFullMessageRecursive());
            }
        }

        // MARK: - Open, Close, Reverse, Synchronize Position

        private void OpenLinkedPosition(
            LocalCopyTradingDependency dependency,
            LinksCollection links,
            IReadOnlyList<Position> parentPositions,
            Position parentPosition,
            Symbol symbol,
            double quantity)
        {
            // Guards calls from reversal and reopen paths, where the required quantity was not
            // checked against the minimum lot.
            if (quantity < symbol.MinLot)
            {
                this.Logger.DebugLog(dependency.ToString(), $"Required quantity {symbol.FormatQuantity(quantity)} is less than min lot. Skipping.");
                return;
            }

            // Close opposing unlinked positions on dependency account that would
            // interfere by partially closing when our opening order executes.
            // E.g. parent opens Buy while an unlinked Sell exists on dependency → close Sell first.
            this.CloseOpposingUnlinkedPositions(dependency, links, parentPositions, parentPosition, symbol);

            this.Logger.DebugLog(dependency.ToString(), $"Open linked position for parent {parentPosition.Id}: {parentPosition.Side} {symbol.FormatQuantity(quantity)} {symbol.Name}");
            // An empty or null ID means the order was rejected, was skipped, or no matching
            // position change was seen before the timeout.
            var positionId = this.PlaceMarketOrderAndWait(dependency, symbol, parentPosition.Side, quantity);
            if (!string.IsNullOrEmpty(positionId))
            {
                // Link returns false when either ID is already linked, for example when the new
                // order grew a dependency position that is linked to another parent; the order
                // stays executed but no link is recorded.
                if (links.Link(parentPosition.Id, positionId))
                {
                    this.Logger.DebugLog(dependency.ToString(), $"Linked positions: {parentPosition.Id} → {positionId}");
                }
                else
                {
                    this.Logger.LogError(dependency.ToString(), $"Can't link {parentPosition.Id} → {positionId}: one of them is already linked");
                }
            }
            else
            {
                this.Logger.LogError(dependency.ToString(), $"Failed to get dependency position ID for parent {parentPosition.Id}");
            }
        }

        private void CloseOpposingUnlinkedPositions(
            LocalCopyTradingDependency dependency,
            LinksCollection links,
            IReadOnlyList<Position> parentPositions,
            Position parentPosition,
            Symbol symbol)
        {
            // Positions are treated as two-sided; the opposing side is the one the dependency's
            // opening order could net against.
            var opposingSide = parentPosition.Side == Side.Buy ? Side.Sell : Side.Buy;

            // If the parent still has an opposing position on the same symbol,
            // the dependency will naturally net when opposite orders execute.
            var hasParentOpposing = parentPositions.Any(p =>
                p.Side == opposingSide &&
                p.Symbol.IsSameAs(parentPosition.Symbol) &&
                !links.ContainsDirect(p.Id));

            // If the parent account itself has an unlinked position on the opposing side of the
            // same symbol, dependency positions on that side are left for that parent position to
            // claim.
            if (hasParentOpposing)
            {
                return;
            }

            // Only dependency positions on the opposing side, on the mapped symbol and not linked
            // to any parent are closed; linked opposing positions are kept.
            foreach (var depPosition in this.GetDependencyPositions(dependency))
            {
                if (depPosition.Side == opposingSide
                    && depPosition.Symbol.IsSameAs(symbol)
                    && !links.ContainsReverse(depPosition.Id))
                {
                    var qty = depPosition.Quantity;
                    // Quantity is compared with the mapped symbol's minimum lot, which is the same
                    // symbol as the dependency position's by the IsSameAs filter.
                    if (qty >= symbol.MinLot)
                    {
                        this.Logger.DebugLog(dependency.ToString(), $"Unlinked {opposingSide} position {depPosition.Id} would consume the opening order. Closing (qty = {symbol.FormatQuantity(qty)})...");
                        this.ClosePositionAndWait(dependency, depPosition, qty);
                    }
                }
            }
        }

        private string PlaceMarketOrderAndWait(LocalCopyTradingDependency dependency, Symbol symbol, Side side, double quantity)
        {
            // The first allowed order type with market behavior is used; without one no order is
            // sent and null is returned.
            var orderTypeId = symbol.GetAlowedOrderTypes(OrderTypeUsage.Create)
                .FirstOrDefault(ot => ot.Behavior == OrderTypeBehavior.Market)?.Id;
            if (orderTypeId is null)
            {
                this.Logger.LogError(dependency.ToString(), $"Can't find market order type for {symbol.Name}");
                return null;
            }

            // Quantity is rounded to the symbol's lot step before the minimum-lot check, so a
            // value that rounds below MinLot is skipped rather than rejected by the platform.
            quantity = quantity.RoundToIncrement(symbol.LotStep);
            if (quantity < symbol.MinLot)
            {
                this.Logger.DebugLog(dependency.ToString(), $"Quantity {symbol.FormatQuantity(quantity)} is less than min lot {symbol.FormatQuantity(symbol.MinLot)}. Skipping.");
                return null;
            }

            // Snapshot existing dependency positions before placing order, so we can detect the new one
            var positionsBefore = dependency.Connection?.BusinessObjects?.Positions?
                .Where(p => p.Symbol.IsSameAs(symbol) &&
                           Equals(p.Account, dependency.Account) &&
                           p.Side == side)
                .ToDictionary(p => p.Id, p => p.Quantity) ?? new Dictionary<string, double>();

            this.Logger.DebugLog(dependency.ToString(), $"Place market order and wait: {side} {symbol.FormatQuantity(quantity)} {symbol.Name}. " +
                $"Positions before = {positionsBefore.Count}");

            // The waiter compares the snapshot of same-side, same-symbol positions with later
            // events to find the position that received the fill and report its ID.
            using var waiter = new PositionWaiter(dependency, symbol, side, quantity, positionsBefore, PositionWaitMode.QuantityIncreased);

            // The handler is attached before the order is sent so that a position event raised
            // during PlaceOrder is not missed.
            Core.Instance.PositionAdded += waiter.OnPositionChanged;
            try
            {
                var requestParameters = new PlaceOrderRequestParameters
                {
                    Symbol = symbol,
                    Account = dependency.Account,
                    Side = side,
                    OrderTypeId = orderTypeId,
                    Quantity = quantity,
                    SendingSource = this.GetSendingSource()
                };
                // When the dependency connection has a Limitation, this call waits on it with the
                // request's type and cancellation token before the order is sent.
                dependency.Connection?.Limitation?.Wait(requestParameters.Type, requestParameters.CancellationToken);
                var result = Core.Instance.PlaceOrder(requestParameters);
                // A rejected order returns null without waiting; the finally block still detaches
                // the handler.
                if (result.Status != TradingOperationResultStatus.Success)
                {
                    this.Logger.LogError(dependency.ToString(), $"Place market order failed: {result.Message}");
                    return null;
                }
                this.Logger.LogTrading(dependency.Connection?.Name, $"Market order placed: {requestParameters.Side} {symbol.FormatQuantity(requestParameters.Quantity)} {symbol.Name}");

                // On timeout the method still returns whatever ID the waiter recorded, which is
                // null if no matching change arrived.
                if (!waiter.Wait(POSITION_WAIT_TIMEOUT))
                {
                    this.Logger.DebugLog(dependency.ToString(), "Timeout waiting for position change after market order.");
                }
                else
                {
                    this.Logger.DebugLog(dependency.ToString(), $"Position change detected. Affected position ID = {waiter.AffectedPositionId}");
                }

                return waiter.AffectedPositionId;
            }
            finally
            {
                // The handler is detached before the using declaration disposes the waiter's event
                // at the end of the method, so no late event reaches a disposed waiter.
                Core.Instance.PositionAdded -= waiter.OnPositionChanged;
            }
        }

        private void ClosePositionAndWait(LocalCopyTradingDependency dependency, Position position, double quantity)
        {
            var symbol = position.Symbol;
            // The requested quantity is rounded to the lot step; rounding can push it above the
            // open quantity, which the next check caps.
            quantity = quantity.RoundToIncrement(symbol.LotStep);
            if (quantity < symbol.MinLot)
            {
                this.Logger.DebugLog(dependency.ToString(), $"Close quantity {symbol.FormatQuantity(quantity)} is less than min lot. Skipping.");
                return;
            }

            // Rounding to the lot step may exceed the current position quantity
            if (quantity > position.Quantity)
            {
                quantity = position.Quantity;
            }

            // Snapshot the expected quantity before closing, so we can detect the exact change
            var quantityBefore = position.Quantity;
            // Example with MinLot 0.1: closing 0.3 of 1.0 expects 0.7 to remain and waits for a
            // decrease, while closing 0.95 of 1.0 leaves 0.05, below MinLot, so it is treated as a
            // full close and waits for removal.
            var expectedQuantityAfter = quantityBefore - quantity;
            var isFullClose = expectedQuantityAfter < symbol.MinLot;

            this.Logger.DebugLog(dependency.ToString(), $"Close position and wait: {symbol.Name} {position.Side} qty = {symbol.FormatQuantity(quantity)}. " +
                $"Position before = {symbol.FormatQuantity(quantityBefore)}, expected = {symbol.FormatQuantity(expectedQuantityAfter)}");

            this.CacheClosedPosition(dependency, position);
            // The full-close flag drives both the request sent by TryReducePosition and the event
            // the waiter accepts as completion.
            using var waiter = new PositionWaiter(dependency, position, expectedQuantityAfter,
                isFullClose ? PositionWaitMode.Removed : PositionWaitMode.QuantityDecreased);
            // Both events are watched: a partial close arrives as PositionAdded with the lower
            // quantity, a full close as PositionRemoved.
            Core.Instance.PositionAdded += waiter.OnPositionChanged;
            Core.Instance.PositionRemoved += waiter.OnPositionRemoved;

            try
            {
                // When no request was sent or it was rejected, the method returns without waiting;
                // the finally block still detaches both handlers.
                if (!this.TryReducePosition(dependency, position, quantity, isFullClose))
                {
                    return;
                }

                // A timeout is only logged; the caller continues with its next step whether or not
                // the change was observed.
                if (!waiter.Wait(POSITION_WAIT_TIMEOUT))
                {
                    this.Logger.DebugLog(dependency.ToString(), $"Timeout waiting for position {position.Id} to reach {symbol.FormatQuantity(expectedQuantityAfter)}.");
                }
                else
                {
                    this.Logger.DebugLog(dependency.ToString(), $"Position {position.Id} reached expected quantity {symbol.FormatQuantity(expectedQuantityAfter)}");
                }
            }
            finally
            {
                Core.Instance.PositionAdded -= waiter.OnPositionChanged;
                Core.Instance.PositionRemoved -= waiter.OnPositionRemoved;
            }
        }

        private bool TryReducePosition(
            LocalCopyTradingDependency dependency,
            Position position,
            double quantity,
            bool isFullClose)
        {
            var symbol = position.Symbol;

            // A close request is sent for full closes, and for partial closes only when the
            // platform rule allows them; otherwise the reduction goes through an opposing market
            // order below.
            if (isFullClose || IsPartialCloseAllowed(position))
            {
                var requestParameters = new ClosePositionRequestParameters
                {
                    Position = position,
                    CloseQuantity = quantity,
                    SendingSource = this.GetSendingSource()
                };
                symbol.Connection.Limitation?.Wait(requestParameters.Type, requestParameters.CancellationToken);
                var result = Core.Instance.ClosePosition(requestParameters);
                if (result.Status != TradingOperationResultStatus.Success)
                {
                    this.Logger.LogError(dependency.ToString(), $"Close position failed: {result.Message}");
                    return false;
                }

                this.Logger.LogTrading(dependency.Connection?.Name, $"Position close requested: {symbol.Name} {position.Side} qty = {symbol.FormatQuantity(quantity)}");
                return true;
            }

            // Platform does not allow partial close — for opposite-netting instruments
            // an opposite order of the remaining size reduces the position. For other netting types
            // the same order would open an opposite position instead, so the reduction is skipped.
            var nettingType = symbol.NettingType;
            // Only opposite-netting instruments reduce a position with an opposite order; for any
            // other netting type the reduction is refused and false is returned.
            if (nettingType is not (NettingType.NetOpposite or NettingType.NetOppositeTarget))
            {
                this.Logger.LogError(dependency.ToString(),
                    $"Can't reduce {position.Id} by {symbol.FormatQuantity(quantity)}: partial close is not allowed for {symbol.Name} and {nettingType} would open an opposite position instead");
                return false;
            }

            var orderTypeId = symbol.GetAlowedOrderTypes(OrderTypeUsage.Create)
                .FirstOrDefault(ot => ot.Behavior == OrderTypeBehavior.Market)?.Id;
            if (orderTypeId is null)
            {
                this.Logger.LogError(dependency.ToString(), $"Can't find market order type for {symbol.Name}");
                return false;
            }

            // The opposing order has the position's reverse side and exactly the reduction
            // quantity, so it nets the position down by that amount.
            var closingRequest = new PlaceOrderRequestParameters
            {
                Symbol = symbol,
                Account = dependency.Account,
                Side = position.Side == Side.Buy ? Side.Sell : Side.Buy,
                OrderTypeId = orderTypeId,
                Quantity = quantity,
                SendingSource = this.GetSendingSource()
            };
            dependency.Connection?.Limitation?.Wait(closingRequest.Type, closingRequest.CancellationToken);
            var closingResult = Core.Instance.PlaceOrder(closingRequest);
            if (closingResult.Status != TradingOperationResultStatus.Success)
            {
                this.Logger.LogError(dependency.ToString(), $"Place opposing market order failed: {closingResult.Message}");
                return false;
            }

            this.Logger.LogTrading(dependency.Connection?.Name, $"Partial close is not allowed for {symbol.Name}. Opposing market order placed: {closingRequest.Side} {symbol.FormatQuantity(quantity)} {symbol.Name}");
            return true;
        }

        private static bool IsPartialCloseAllowed(Position position)
        {
            // The rule is looked up by its name string for this position's account and symbol; any
            // status other than Success counts as not allowed.
            return Core.Instance.RulesManager.IsAllowed("Allow partial close position", position.Account, position.Symbol).Status == TradingOperationStatus.Success;
        }

        // MARK: - Helpers

        private LinksCollection GetLinksCollection(LocalCopyTradingDependency dependency)
        {
            // GetOrAdd creates a collection on first use of a dependency and returns the stored
            // one after that.
            return this.linkedPositions.GetOrAdd(dependency, _ => new LinksCollection());
        }

        private Position FindPositionById(LocalCopyTradingDependency dependency, string positionId)
        {
            // Returns null when the connection, its business objects or a position with this ID on
            // the dependency account is missing; callers treat null as the position being gone.
            return dependency.Connection?.BusinessObjects?.Positions?
                .FirstOrDefault(p => p.Id == positionId &&
                                     Equals(p.Account, dependency.Account));
        }

        private IReadOnlyList<Position> GetParentPositions()
        {
            // Positions are filtered to the context account and copied into a list, so later
            // platform changes do not alter the snapshot; a missing connection yields an empty
            // list.
            return this.ParentConnection?
                .BusinessObjects?.Positions?
                .Where(p => Equals(p.Account, this.Context.Account))
                .ToList() ?? new List<Position>();
        }

        private IReadOnlyList<Position> GetDependencyPositions(LocalCopyTradingDependency dependency)
        {
            // Same filtering for the dependency account, returning a fresh list on each call so
            // callers can iterate while closing positions.
            return dependency.Connection?
                .BusinessObjects?.Positions?
                .Where(p => Equals(p.Account, dependency.Account))
                .ToList() ?? new List<Position>();
        }

        /// <summary>
        /// Tries to adopt an existing, unlinked dependency position that matches the parent's symbol and side.
        /// This handles account switch: positions already exist on the dependency account.
        /// When multiple unlinked positions match, chooses the one whose quantity is closest to the required quantity.
        /// </summary>
        private Position TryAdoptPosition(
            LocalCopyTradingDependency dependency,
            LinksCollection links,
            Position parentPosition,
            Symbol symbol,
            double requiredQuantity)
        {
            var depPositions = this.GetDependencyPositions(dependency);

            // Among unlinked same-side, same-symbol positions the one closest to the required
            // quantity wins: required 1.0 with candidates 0.8 and 1.5 picks 0.8 (distance 0.2
            // against 0.5); OrderBy is stable, so ties keep list order.
            var candidate = depPositions
                .Where(p => p.Side == parentPosition.Side &&
                            p.Symbol.IsSameAs(symbol) &&
                            !links.ContainsReverse(p.Id))
                .OrderBy(p => Math.Abs(p.Quantity - requiredQuantity))
                .FirstOrDefault();

            if (candidate is null)
            {
                return null;
            }

            // A failed link returns null, so the caller opens a new position instead of adopting
            // this one.
            if (!links.Link(parentPosition.Id, candidate.Id))
            {
                this.Logger.LogError(dependency.ToString(), $"Can't adopt {candidate.Id} for parent {parentPosition.Id}: one of them is already linked");
                return null;
            }

            this.Logger.DebugLog(dependency.ToString(), $"Adopted existing dependency position: {parentPosition.Id} → {candidate.Id}");
            return candidate;
        }

        private double CalculateRequiredQuantity(Position parentPosition, LocalCopyTradingDependency dependency, Symbol depSymbol)
        {
            double quantity;
            if (dependency.QuantityMode == LocalCopyTradingQuantityMode.Multiplier)
            {
                // Multiplier mode scales the parent quantity directly, for example 2.5 with a
                // multiplier of 0.4 gives 1.0.
                quantity = parentPosition.Quantity * dependency.QuantityMultiplier;
            }
            else
            {
                // Other modes build an unsent order request that mirrors the parent position and
                // let CalculateQuantity convert it for the dependency symbol and account.
                var orderTypeId = parentPosition.Symbol.GetAlowedOrderTypes(OrderTypeUsage.Create)
                    .FirstOrDefault(ot => ot.Behavior == OrderTypeBehavior.Market)?.Id;

                var tempRequest = new PlaceOrderRequestParameters
                {
                    Symbol = parentPosition.Symbol,
                    Account = this.Context.Account,
                    Side = parentPosition.Side,
                    Quantity = parentPosition.Quantity,
                    OrderTypeId = orderTypeId
                };

                quantity = tempRequest.CalculateQuantity(depSymbol, dependency.Account);
            }

            // The result is floored to the dependency symbol's lot step, so the copy never exceeds
            // the computed size, and negatives are clamped to zero; a zero result is later skipped
            // as below the minimum lot.
            quantity = quantity.FloorToIncrement(depSymbol.LotStep);
            return Math.Max(0, quantity);
        }

        // MARK: - Position state equality

        private readonly record struct PositionState(string SymbolId, Side Side, double Quantity)
        {
            /// <summary>
            /// Symbol ID is read null-conditionally, so a position without a symbol yields a state
            /// with a null symbol ID instead of throwing.
            /// </summary>
            public static PositionState From(Position position)
            {
                return new PositionState(position.Symbol?.Id, position.Side, position.Quantity);
            }
        }

        // MARK: - PositionWaiter

        private enum PositionWaitMode
        {
            /// <summary>
            /// Used after market orders; completion requires the position's quantity to grow by the
            /// expected delta or a new position of that size.
            /// </summary>
            QuantityIncreased,
            /// <summary>
            /// Used for partial closes; completion requires the target position's quantity to drop
            /// to the expected remainder, or the target to be removed.
            /// </summary>
            QuantityDecreased,
            /// <summary>
            /// Used for full closes; completion happens only on removal of the target position.
            /// </summary>
            Removed
        }

        /// <summary>
        /// Waits for a specific position change after an order.
        /// First captures position snapshots before the order, then compares after.
        /// </summary>
        private sealed class PositionWaiter : IDisposable
        {
            private readonly LocalCopyTradingDependency dependency;

            private readonly Symbol symbol;

            private readonly Side side;

            private readonly PositionWaitMode mode;
            /// <summary>
            /// Set once by an event handler thread and awaited by the synchronization thread
            /// through Wait.
            /// </summary>
            private readonly ManualResetEventSlim completionEvent;

            // For market order mode: snapshot positions before, detect which one changed
            private readonly Dictionary<string, double> positionsBefore;
            /// <summary>
            /// Quantity of the market order; compared with either the growth of an existing
            /// position or the size of a new one.
            /// </summary>
            private readonly double expectedDelta;

            // For close mode: track specific position by ID
            private readonly string targetPositionId;
            /// <summary>
            /// Expected quantity left on the target position after a partial close.
            /// </summary>
            private readonly double targetQuantity;

            /// <summary>
            /// Only the QuantityIncreased path sets this, so it stays null for close waits and when
            /// no matching fill was observed.
            /// </summary>
            public string AffectedPositionId { get; private set; }

            // Constructor for market order mode (quantity increased)
            public PositionWaiter(LocalCopyTradingDependency dependency, Symbol symbol, Side side,
                double expectedDelta, Dictionary<string, double> positionsBefore, PositionWaitMode mode)
            {
                // This constructor leaves the close-mode fields unset, so it is meant for
                // QuantityIncreased.
                this.dependency = dependency;
                this.symbol = symbol;
                this.side = side;
                this.mode = mode;
                this.expectedDelta = expectedDelta;
                this.positionsBefore = positionsBefore;
                this.completionEvent = new ManualResetEventSlim(false);
            }

            // Constructor for position closing mode (quantity decreased/removed)
            public PositionWaiter(LocalCopyTradingDependency dependency, Position targetPosition,
                double targetQuantity, PositionWaitMode mode)
            {
                // This constructor leaves positionsBefore null; OnPositionChanged reads it only in
                // QuantityIncreased mode, so this constructor suits the two close modes.
                this.dependency = dependency;
                this.symbol = targetPosition.Symbol;
                this.side = targetPosition.Side;
                this.mode = mode;
                this.targetPositionId = targetPosition.Id;
                this.targetQuantity = targetQuantity;
                this.completionEvent = new ManualResetEventSlim(false);
            }

            public void OnPositionChanged(Position position)
            {
                // Events for other symbols, accounts or sides are ignored, which is why the
                // snapshot only holds same-side, same-symbol positions.
                if (!this.IsRelevantPosition(position))
                {
                    return;
                }

                switch (this.mode)
                {
                    case PositionWaitMode.QuantityIncreased:
                        // A position found in the snapshot existed before the order, so its growth
                        // is measured against the recorded quantity rather than its total.
                        if (this.positionsBefore.TryGetValue(position.Id, out var quantityBefore))
                        {
                            // Existing position — check delta
                            if (position.Quantity - quantityBefore >= this.expectedDelta - this.symbol.LotStep / 2)
                            {
                                // Growth is accepted within half a lot step below the expected
                                // delta: existing 1.0, order 0.5 and lot step 0.1 complete once
                                // the quantity reaches 1.45.
                                this.AffectedPositionId = position.Id;
                                this.completionEvent.Set();
                            }
                        }
                        else
                        {
                            // New position — check total
                            if (position.Quantity >= this.expectedDelta - double.Epsilon)
                            {
                                // A position not in the snapshot is new and must hold at least the
                                // ordered quantity; double.Epsilon makes this comparison
                                // effectively exact.
                                this.AffectedPositionId = position.Id;
                                this.completionEvent.Set();
                            }
                        }
                        break;
                    case PositionWaitMode.QuantityDecreased:
                        // The quantity may sit up to half a lot step above the target: target 0.7
                        // with lot step 0.1 completes at 0.75 or below.
                        if (position.Id == this.targetPositionId && position.Quantity <= this.targetQuantity + this.symbol.LotStep / 2)
                        {
                            this.completionEvent.Set();
                        }
                        break;
                }
            }

            public void OnPositionRemoved(Position position)
            {
                if (!this.IsRelevantPosition(position))
                {
                    return;
                }

                // Removal of the target completes both close modes, since a partial close can end
                // with the whole position gone.
                if (position.Id == this.targetPositionId && this.mode is PositionWaitMode.QuantityDecreased or PositionWaitMode.Removed)
                {
                    this.completionEvent.Set();
                }
            }

            public bool Wait(TimeSpan timeout)
            {
                // Blocks the calling thread until the event is set or the timeout passes,
                // returning false on timeout.
                return this.completionEvent.Wait(timeout);
            }

            private bool IsRelevantPosition(Position position)
            {
                // All three criteria must match; position IDs are checked separately by the
                // mode-specific handlers.
                return position.Symbol.IsSameAs(this.symbol) &&
                       Equals(position.Account, this.dependency.Account) &&
                       position.Side == this.side;
            }

            public void Dispose()
            {
                // Releases the wait handle; callers detach both event handlers before this runs.
                this.completionEvent.Dispose();
            }
        }
    }
}
