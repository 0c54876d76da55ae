/*
 * Void callbacks for four kinds of market data: quote, trade, mark and level 2. Each kind has two
 * delegates, one taking an IGateIOSymbol source and one taking IGateIOAdditionalModelInfo, and
 * each delegate takes that source plus the matching payload.
 */
using GateIOVendor.Request_Logic;

namespace GateIOVendor.Response_Logic;

delegate void GateIOQuoteEventHandler(IGateIOAdditionalModelInfo info, IGateIOQuote quote);

delegate void GateIOSymbolTradeEventHandler(IGateIOSymbol symbol, IGateIOTrade trade);

delegate void GateIOSymbolMarkEventHandler(IGateIOSymbol symbol, IGateIOMark mark);

delegate void GateIOSymbolQuoteEventHandler(IGateIOSymbol symbol, IGateIOQuote quote);

delegate void GateIOSymbolLevel2EventHandler(IGateIOSymbol symbol, IGateIOLevel2 level2);

delegate void GateIOMarkEventHandler(IGateIOAdditionalModelInfo info, IGateIOMark mark);

delegate void GateIOTradeEventHandler(IGateIOAdditionalModelInfo info, IGateIOTrade trade);

delegate void GateIOLevel2EventHandler(IGateIOAdditionalModelInfo info, IGateIOLevel2 level2);
