/*
 * Holds one order book as two lists of price levels, asks and bids. Each level has a price, a size
 * and a time. The constructor creates both lists, and their setters are private, so neither list
 * is ever null.
 */
using System;
using System.Collections.Generic;
using System.Reflection;

namespace ProjectXVendor.API.RTD.Models
{
    [Obfuscation(Exclude = true)]
    class ProjectXOrderBook
    {
        public List<ProjectXOrderBookItem> Asks
        {
            get;
            private set;
        }

        public List<ProjectXOrderBookItem> Bids
        {
            get;
            private set;
        }

        public ProjectXOrderBook()
        {
            this.Asks = new List<ProjectXOrderBookItem>();
            this.Bids = new List<ProjectXOrderBookItem>();
        }
    }

    /// <summary>
    /// This is a struct, so reading a level out of a list gives a copy, and changing the copy does
    /// not change the stored entry.
    /// </summary>
    [Obfuscation(Exclude = true)]
    struct ProjectXOrderBookItem
    {
        public double Price
        {
            get;
            set;
        }

        public double Size
        {
            get;
            set;
        }

        public DateTime Time
        {
            get;
            set;
        }
    }
}
