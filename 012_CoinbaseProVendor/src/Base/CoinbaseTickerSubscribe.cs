/*
 * Holds the subscription state of one symbol: which data kinds are on, the last day bar seen and a
 * first-trade flag. Update tells whether a new day bar changes the 24h high, low or open.
 */
namespace CoinbaseProVendor.Base
{
    using global::CoinbaseProVendor.API;

    internal class CoinbaseTickerSubscribe
    {
        private string id;
        private bool receiveQuote;
        private bool receiveLast;
        private bool receiveLevel2;
        private ICoinbaseDayBar dayBar;
        private bool isFirstTrade;

        #region Properties
        public string Id { get => id; private set => id = value; }
        public bool ReceiveQuote { get => receiveQuote; internal set => receiveQuote = value; }
        public bool ReceiveLast { get => receiveLast; internal set => receiveLast = value; }
        public bool ReceiveLevel2 { get => receiveLevel2; internal set => receiveLevel2 = value; }
        public ICoinbaseDayBar DayBar { get => dayBar; private set => dayBar = value; }
        public bool IsFirstTrade { get => isFirstTrade; internal set => isFirstTrade = value; }
        #endregion

        #region Constructors
        public CoinbaseTickerSubscribe(string id)
        {
            Id = id;
        }
        #endregion

        internal bool Update(ICoinbaseDayBar data)
        {
            bool update;
            // The first bar always counts as a change. After that, a stored High24H of 100 and a
            // new one of 101 gives true, while a bar differing only in other members gives false;
            // the new bar is stored either way.
            if (DayBar == null)
                update = true;
            else
                update = DayBar.High24H != data.High24H ||
                    DayBar.Low24H != data.Low24H ||
                    DayBar.Open24H != data.Open24H;

            DayBar = data;
            return update;
        }
    }
}
