/*
 * Groups what is known about one account: its type and name, per-currency entries, fee info,
 * margin summary, open profit, and position and order counts. The constructor fixes the starting
 * type and gives Currencies and MarginSummary fresh empty objects. FeeInfo stays null until it is
 * assigned.
 */
using PoloniexVendor.PoloniexAPI.Models;
using System;
using System.Collections.Generic;

namespace 낷
{
    class PoloniexAccount
    {
        private PoloniexAccountType type;

        private string name;
        /// <summary>
        /// The fully qualified name here and the short name in the constructor refer to the same
        /// PoloniexCurrency type, which the using directive imports.
        /// </summary>
        private List<PoloniexVendor.PoloniexAPI.Models.PoloniexCurrency> currencies;
        private FeeInfo feeInfo;
        private MarginSummary marginSummary;

        private double openPnL;
        private int positionsCount;
        private int ordersCount;

        /// <summary>
        /// Type has a public setter, so the value passed to the constructor can be replaced later.
        /// </summary>
        public PoloniexAccountType Type {
            get { return type; }
            set { type = value; }
        }
        
        public string Name {
            get { return name; }
            set { name = value; }
        }
        public List<PoloniexVendor.PoloniexAPI.Models.PoloniexCurrency> Currencies
        {
            get { return currencies; }
            set { currencies = value; }
        }
        public FeeInfo FeeInfo {
            get { return feeInfo; }
            set { feeInfo = value; }
        }
        public MarginSummary MarginSummary {
            get { return marginSummary; }
            set { marginSummary = value; }
        }

        public double OpenPnL
        {
            get { return openPnL; }
            set { openPnL = value; }
        }
        public int PositionsCount
        {
            get { return positionsCount; }
            set { positionsCount = value; }
        }
        public int OrdersCount
        {
            get { return ordersCount; }
            set { ordersCount = value; }
        }

        /// <summary>
        /// Callers get a non-null Currencies list and MarginSummary, so they can add and read
        /// without null checks. OpenPnL and both counts start at 0.
        /// </summary>
        public PoloniexAccount(PoloniexAccountType t)
        {
            Type = t;
            Currencies = new List<PoloniexCurrency>();
            MarginSummary = new MarginSummary();
        }
    }
}
