namespace IBApi
{
        /// <summary>
        /// Order trigger methods
        /// </summary>
        public enum TriggerMethod
        {
            /// <summary>
            /// The default value. The "double bid/ask" method will be used for orders for OTC stocks and US options. All other orders will used the "last" method.
            /// </summary>
            Default = 0,
            /// <summary>
            /// use double bid/ask function, where stop orders are triggered based on two consecutive bid or ask prices.
            /// </summary>
            DoubleBidAsk = 1,
            /// <summary>
            /// use last function, where stop orders are triggered based on the last price.
            /// </summary>
            Last = 2,
            /// <summary>
            /// double last function.
            /// </summary>
            DoubleLast = 3,
            /// <summary>
            /// bid/ask function.
            /// </summary>
            BidAsk = 4,
            /// <summary>
            /// last or bid/ask function.
            /// </summary>
            LastOfBidAsk = 7,
            /// <summary>
            /// mid-point function.
            /// </summary>
            MidPoint = 8
        }
}
