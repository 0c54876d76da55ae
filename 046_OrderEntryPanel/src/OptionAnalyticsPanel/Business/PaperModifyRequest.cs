/*
 * Extends a paper request with selection state, trading quantity and strategy membership, and
 * gives it an identity for lookups. Equals matches symbols and, for option legs, strikes, and also
 * requires the same strategy id when either side has one. UniqueIdHash turns the symbol id plus
 * strategy trading id into a 20-character hex MD5 prefix and recomputes it only when that combined
 * id changes.
 */
using System;
using System.Security.Cryptography;
using System.Text;
using TradingPlatform.BusinessLayer;

namespace OptionAnalyticsPanel.Business
{
    public class PaperModifyRequest : PaperRequest, ICurrentSymbol
    {
        private MD5 md5 = MD5.Create();

        public bool IsSelected { get; internal set; } = true;
        public string TestRealTableRowId { get; internal set; }
        public double TradingQuantity { get; internal set; }
        /// <summary>
        /// A request counts as the underlier leg when its symbol has no underlier of its own.
        /// </summary>
        public bool IsUnderlier => Symbol != null && Symbol.Underlier == null;
        public string UniqueId => SymbolId + StrategyTradingId;
        public string uniqueIdHash_cached;
        public string UniqueId_cached;
        public string UniqueIdHash
        {
            get
            {
                // Recomputes when the combined id differs from the cached one or no hash exists
                // yet, so changing StrategyTradingId yields a new hash on next read.
                if (UniqueId != UniqueId_cached || String.IsNullOrEmpty(uniqueIdHash_cached))
                {
                    UniqueId_cached = UniqueId;
                    // The 32 hex digits of the MD5 digest lose their hyphens and are cut to the
                    // first 20.
                    string s = BitConverter.ToString(md5.ComputeHash(Encoding.UTF8.GetBytes(UniqueId))).Replace("-", String.Empty).Substring(0, 20);
                    uniqueIdHash_cached = s;
                    return (s);
                }
                return (uniqueIdHash_cached);
            }
        }
        public string StrategyId { get; internal set; }
        public string StrategyName { get; internal set; }
        public string StrategyTradingId { get; internal set; }

        #region ICurrentSymbol
        Symbol ICurrentSymbol.CurrentSymbol
        {
            get => Symbol;
            // Assignments are ignored, so the current symbol is always the request's own symbol.
            set { }
        }
        #endregion

        public override bool Equals(object obj)
        {
            if (obj == null)
                return false;

            if (!(obj is PaperModifyRequest r))
                return false;

            bool ret;

            if (r.IsUnderlier && IsUnderlier)
                ret = r.Symbol.Equals(Symbol) && r.Symbol.ExpirationDate.Equals(r.Symbol.ExpirationDate);
            else
                ret = r.Symbol.Equals(Symbol) && r.Symbol.ExpirationDate.Equals(r.Symbol.ExpirationDate) && r.Symbol.StrikePrice.Equals(Symbol.StrikePrice);
            
            // When either side has a strategy id, both need equal non-null ids; two requests
            // without ids match on symbol data alone.
            if (r.StrategyId != null || StrategyId != null)
                ret = ret && r.StrategyId != null && StrategyId != null && r.StrategyId == StrategyId;

            return ret;
        }

        public PaperModifyRequest()
        {

        }

        /// <summary>
        /// Copies the fields added here on top of the base copy; the hash cache is not copied and
        /// is rebuilt on first read.
        /// </summary>
        public PaperModifyRequest(PaperModifyRequest request)
            : base(request)
        {
            IsSelected = request.IsSelected;
            StrategyId = request.StrategyId;
            StrategyName = request.StrategyName;
            TestRealTableRowId = request.TestRealTableRowId;
            TradingQuantity = request.TradingQuantity;
            StrategyTradingId = request.StrategyTradingId;
        }
    }
}
