/*
 * Keeps lookup tables built from a SnapshotData: accounts, assets, symbols and day bars keyed by
 * their ids, plus the set of symbol types seen. Build one instance, then call Reload with each
 * snapshot. Reload overwrites entries by key and removes none, so entries missing from a later
 * snapshot stay from earlier ones. Any failure while reading the snapshot is logged and rethrown
 * as a plain Exception carrying the bad-snapshot message.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.HistoryGenerators;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Serialization;

namespace TradingEmulator
{
    public sealed class SnapshotWrapper
    {
        private IDictionary<string, MessageAsset> assetsDictionary;

        public IDictionary<string, MessageAsset> AssetsDictionary
        {
            get { return assetsDictionary; }
            private set { assetsDictionary = value; }
        }

        /// <summary>
        /// Crypto accounts share this table with ordinary accounts; they are written second, so a
        /// crypto account with the same AccountId replaces the ordinary one.
        /// </summary>
        private IDictionary<string, MessageAccount> accountDicitonary;

        public IDictionary<string, MessageAccount> AccountDicitonary
        {
            get { return accountDicitonary; }
            private set { accountDicitonary = value; }
        }

        private IDictionary<string, MessageSymbol> messageSymbolDictionary;

        public IDictionary<string, MessageSymbol> MessageSymbolDictionary
        {
            get { return messageSymbolDictionary; }
            private set { messageSymbolDictionary = value; }
        }

        private IDictionary<string, DayBar> dayBarsDictionary;
        /// <summary>
        /// Only grows across reloads; it is exposed as IEnumerable so callers cannot add to it.
        /// </summary>
        private readonly HashSet<SymbolType> symbolTypes;

        public IDictionary<string, DayBar> DayBarsDictionary
        {
            get { return dayBarsDictionary; }
            private set { dayBarsDictionary = value; }
        }

        public IEnumerable<SymbolType> SymbolTypes => symbolTypes;

        private SnapshotData snapshotData;

        public SnapshotData SnapshotData
        {
            get { return snapshotData; }
            private set { snapshotData = value; }
        }

        public SnapshotWrapper()
        {
            AssetsDictionary = new Dictionary<string, MessageAsset>();
            AccountDicitonary = new Dictionary<string, MessageAccount>();
            MessageSymbolDictionary = new Dictionary<string, MessageSymbol>();
            DayBarsDictionary = new Dictionary<string, DayBar>();
            symbolTypes = new HashSet<SymbolType>();
        }

        public void Reload(SnapshotData snapshotData)
        {
            try
            {
                // The snapshot is stored before any table is filled, so after a failure this
                // property already holds the new snapshot while the tables are only partly
                // updated.
                SnapshotData = snapshotData;
                foreach (MessageAccount account in SnapshotData.AccountMessages)
                {
                    AccountDicitonary[account.AccountId] = account;
                }

                // Only CryptoAccounts is null-checked; a null in any other collection throws and
                // lands in the catch below.
                if (SnapshotData.CryptoAccounts != null)
                {
                    foreach (MessageCryptoAccount account in SnapshotData.CryptoAccounts)
                    {
                        AccountDicitonary[account.AccountId] = account;
                    }
                }

                foreach (MessageAsset asset in SnapshotData.AssetsMessages)
                {
                    AssetsDictionary[asset.Id] = asset;
                }

                foreach (MessageSymbol symbol in SnapshotData.SymbolMessages)
                {
                    MessageSymbolDictionary[symbol.Id] = symbol;
                    symbolTypes.Add(symbol.SymbolType);
                }

                foreach (DayBar dayBar in SnapshotData.DayBars)
                {
                    // One bar per symbol: a later bar with the same SymbolId overwrites an earlier
                    // one.
                    DayBarsDictionary[dayBar.SymbolId] = dayBar;
                }
            }
            catch (Exception e)
            {
                Core.Instance.Loggers.Log(e);
                // The caught exception is only logged, not attached as the inner exception, so
                // callers see just the message.
                throw new Exception(ConnectionMessages.BadSnapshotData);
            }
        }
    }
}
