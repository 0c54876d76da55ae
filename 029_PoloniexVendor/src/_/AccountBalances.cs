/*
 * Holds three maps from string keys to amounts, bound to the JSON keys "exchange", "margin" and
 * "lending". A key missing from the JSON leaves its dictionary null, so check for null before
 * enumerating.
 */
using Newtonsoft.Json;
using PoloniexVendor.PoloniexAPI.Models;
using System;
using System.Collections.Generic;

namespace 낷
{
    class AccountBalances
    {
        /// <summary>
        /// The setters store the caller's dictionary reference itself. Later changes to that
        /// dictionary show through these properties.
        /// </summary>
        private Dictionary<string, Double> exchange;
        private Dictionary<string, Double> margin;
        private Dictionary<string, Double> lending;

        [JsonProperty(PropertyName = "exchange")]
        public Dictionary<string, Double> Exchange
        {
            get
            {
                return this.exchange;
            }
            set
            {
                this.exchange = value;
            }
        }

        [JsonProperty(PropertyName = "margin")]
        public Dictionary<string, Double> Margin
        {
            get
            {
                return this.margin;
            }
            set
            {
                this.margin = value;
            }
        }

        [JsonProperty(PropertyName = "lending")]
        public Dictionary<string, Double> Lending
        {
            get
            {
                return this.lending;
            }
            set
            {
                this.lending = value;
            }
        }
    }
}
