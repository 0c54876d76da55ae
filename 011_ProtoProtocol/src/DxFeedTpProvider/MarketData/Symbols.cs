/*
 * Caches contract descriptions from a DxFeedClient under two keys, contract id and symbol, and
 * fetches a missing contract with a ten-second timeout. Symbol lookups go from the symbol map to
 * the id map; id lookups fill both maps, taking the symbol from the response's FeedSymbol. A
 * failed fetch is logged under the client's connection name and is not cached, so the next call
 * fetches again.
 */
global using ProtoProtocol;
global using System.Collections.Concurrent;
using TradingPlatform.BusinessLayer;

namespace DxFeedTpProvider.MarketData;

class Symbols : IDisposable
{
   readonly DxFeedClient m_client;
   readonly IDictionary<long, ContractRespMsg> m_idToContractMap;
   readonly IDictionary<string, long> m_symbolToContractIdMap;

   public Symbols(DxFeedClient client)
   {
      m_client = client;
      // Concurrent dictionaries let several threads share the cache.
      m_idToContractMap = new ConcurrentDictionary<long, ContractRespMsg>();
      m_symbolToContractIdMap = new ConcurrentDictionary<string, long>();
   }

   internal bool TryGetValueBySymbol(string symbol, out ContractRespMsg result)
   {
      if (!m_symbolToContractIdMap.TryGetValue(symbol, out long contractId))
      {
         using var cancel = new CancellationTokenSource(TimeSpan.FromSeconds(10));
         var resp = m_client.GetContract(symbol, cancel.Token, out string error);

         if (!string.IsNullOrEmpty(error))
         {
            Core.Instance.Loggers.Log(error, LoggingLevel.Error, m_client.ConnectionName);
         }
         else
         {
            // The chained assignment also sets contractId, which the final lookup then reads.
            m_symbolToContractIdMap[symbol] = contractId = resp.ContractId;
            m_idToContractMap[contractId] = resp;
         }
      }

      // After a cache hit this reads the stored response rather than fetching again.
      return m_idToContractMap.TryGetValue(contractId, out result);
   }

   internal bool TryGetValueBySymbol(long contractId, out ContractRespMsg result)
   {
      if (m_idToContractMap.TryGetValue(contractId, out result!))
      {
         return true;
      }

      using var cancel = new CancellationTokenSource(TimeSpan.FromSeconds(10));
      var resp = m_client.GetContract(contractId, cancel.Token, out string error);

      if (string.IsNullOrEmpty(error))
      {
         // Records the feed symbol from the response, so later symbol lookups find this contract
         // without a fetch.
         m_symbolToContractIdMap[resp.FeedSymbol] = contractId;
         m_idToContractMap[contractId] = result = resp;
         return true;
      }
      else
      {
         Core.Instance.Loggers.Log(error, LoggingLevel.Error, m_client.ConnectionName);
         return false;
      }
   }

   public void Dispose()
   {
      // Only empties both caches; the client is not disposed here.
      m_idToContractMap.Clear();
      m_symbolToContractIdMap.Clear();
   }
}
