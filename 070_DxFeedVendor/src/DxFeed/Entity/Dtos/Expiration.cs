/*
 * Holds one option expiration date together with the instrument profiles that expire on it.
 */
using com.dxfeed.ipf;
using System;
using System.Collections.Generic;

namespace DxFeed.Entity.Dtos
{
    internal class Expiration
    {
        private DateTime _date;
        private IList<InstrumentProfile> _instruments;
        public DateTime Date { get => _date; set => _date = value; }
        public IList<InstrumentProfile> Instruments { get => _instruments; set => _instruments = value; }
    }
}
