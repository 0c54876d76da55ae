using ProjectXVendor.API.REST.Models;
using ProjectXVendor.API.RTD.Models;

namespace ProjectXVendor.API.RTD;

// The client's market events: the contract and the item the market hub's message became (ProjectXClient raises them).
internal delegate void ProjectXQuoteReceiveEvent(ProjectXContract contract, ProjectXQuoteItem quote);
internal delegate void ProjectXLastReceiveEvent(ProjectXContract contract, ProjectXLastItem last);
internal delegate void ProjectXDayBarReceiveEvent(ProjectXContract contract, ProjectXDayBarItem dayBar);
internal delegate void ProjectXOrderBookSnapshotReceiveEvent(ProjectXContract contract, ProjectXOrderBook orderBook);
internal delegate void ProjectXOrderBookUpdateReceiveEvent(ProjectXContract contract, ProjectXOrderBook orderBook);
