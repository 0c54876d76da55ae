/*
 * Batches subscribe and unsubscribe requests per subscription type and sends them once per second.
 * Enqueue cancels opposite requests still pending: unsubscribing a symbol that has a pending
 * subscribe just drops that subscribe, and the reverse also holds. Otherwise the symbol joins its
 * pending set. On each timer tick Flush sends all pending subscribes and then all pending
 * unsubscribes, one UpdateSubscriptions call per type on a background task, and then empties both
 * dictionaries. Enqueue and Flush share those dictionaries under lock(this).
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using BellaVio.API;

namespace BellaVio.Integration;

internal class ValratecUnsubscribeManager : IDisposable {
    private readonly ValratecSubscriptionClient client;
    private readonly Timer timer;
    private readonly IDictionary<ValratecSubscriptionType, HashSet<string>> pendingUnsubscribes;
    private readonly IDictionary<ValratecSubscriptionType, HashSet<string>> pendingSubscribes;

    public ValratecUnsubscribeManager(ValratecSubscriptionClient subscriptionClient) {
        client = subscriptionClient;
        // Due time and period of -1 create the timer disabled, so nothing is sent before Start.
        timer = new Timer(Flush, null, -1, -1);
        pendingUnsubscribes = new Dictionary<ValratecSubscriptionType, HashSet<string>>();
        pendingSubscribes = new Dictionary<ValratecSubscriptionType, HashSet<string>>();
    }

    internal void Start() { timer.Change(TimeSpan.Zero, TimeSpan.FromSeconds(1)); }

    internal void Stop() { timer.Change(-1, -1); }

    public void Dispose() {
        Stop();
        timer.Dispose();
    }

    internal void Unsubscribe(string symbol, ValratecSubscriptionType type) { Enqueue(symbol, type, true); }

    internal void Subscribe(string symbol, ValratecSubscriptionType type) { Enqueue(symbol, type, false); }

    private void Enqueue(string symbol, ValratecSubscriptionType type, bool unsubscribe)
    {
        lock (this) {
            if (unsubscribe) {
                // Example: Subscribe("A", T) followed by Unsubscribe("A", T) before a flush leaves
                // nothing pending, so neither request is sent. A removed set that becomes empty is
                // dropped so Flush sends no empty batch.
                if (pendingSubscribes.TryGetValue(type, out var symbols) && symbols != null && symbols.Remove(symbol)) {
                    if (symbols.Count == 0) {
                        pendingSubscribes.Remove(type);
                    }
                } else {
                    if (!pendingUnsubscribes.TryGetValue(type, out symbols)) {
                        pendingUnsubscribes[type] = symbols = new HashSet<string>();
                    }

                    // HashSet ignores duplicates, so repeated unsubscribes for one symbol are sent
                    // once.
                    symbols.Add(symbol);
                }
            } else {
                if (pendingUnsubscribes.TryGetValue(type, out var symbols) && symbols != null && symbols.Remove(symbol)) {
                    if (symbols.Count == 0) {
                        pendingUnsubscribes.Remove(type);
                    }
                } else {
                    if (!pendingSubscribes.TryGetValue(type, out symbols)) {
                        pendingSubscribes[type] = symbols = new HashSet<string>();
                    }

                    symbols.Add(symbol);
                }
            }
        }
    }

    private void Flush(object state)
    {
        lock (this) {
            if (pendingUnsubscribes.Count == 0 && pendingSubscribes.Count == 0) {
                return;
            }

            foreach (var pending in pendingSubscribes) {
                // ToArray copies the symbols before Clear, because Send runs the call later on
                // another task and would otherwise see the emptied set.
                Send(pending.Value.ToArray(), pending.Key, false);
                pending.Value.Clear();
            }

            // The dictionaries are cleared after the loop, since changing a Dictionary while
            // enumerating it throws.
            pendingSubscribes.Clear();
            foreach (var pending in pendingUnsubscribes) {
                Send(pending.Value.ToArray(), pending.Key, true);
                pending.Value.Clear();
            }

            pendingUnsubscribes.Clear();
        }
    }

    private void Send(IEnumerable<string> symbols, ValratecSubscriptionType type, bool unsubscribe)
    {
        // The task is neither awaited nor observed. Subscribe and unsubscribe calls from one flush
        // may therefore run in any order, and Flush does not see their exceptions.
        Task.Factory.StartNew(delegate { client.UpdateSubscriptions(symbols, type, unsubscribe); });
    }
}
