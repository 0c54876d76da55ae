/*
 * Holds the display templates for smart view labels, each a settable string whose default contains
 * a brace placeholder, and maps certain flag strings to their template.
 */
using System;
using System.Collections.Generic;

namespace CustomScalper.Settings
{
    internal sealed class SmartViewStrings
    {
        #region Flags
        public string LimitOrder { get { return _limitOrder; } set { _limitOrder = value; } }
        public string StopOrder { get { return _stopOrder; } set { _stopOrder = value; } }
        public string Qty { get { return _qty; } set { _qty = value; } }
        public string Queue { get { return _queue; } set { _queue = value; } }
        public string TP { get { return _targetProfit; } set { _targetProfit = value; } }
        public string SL { get { return _stopLoss; } set { _stopLoss = value; } }
        public string StopLimit { get { return _stopLimit; } set { _stopLimit = value; } }
        public string Points { get { return _points; } set { _points = value; } }
        public string Ticks { get { return _ticks; } set { _ticks = value; } }



        /// <summary>
        /// Compares the input with C# string equality against three Fl values in turn and returns
        /// the limit-order, stop-order or stop-limit template. Any other string is returned
        /// unchanged, so callers get either a template or the input back.
        /// </summary>
        public string ResolveFlag(string fl)
        {
            if (fl == Fl.INE)
            {
                return LimitOrder;
            }
            else
            if (fl == Fl.INS)
            {
                return StopOrder;
            }
            else
            if (fl == Fl.INZ)
            {
                return StopLimit;
            }
            return fl;
        }
        #endregion

        #region Fields
        /// <summary>
        /// These defaults apply until a property setter replaces them.
        /// </summary>
        private string _limitOrder = "LO: {N}";
        private string _stopOrder = "SO: {N}";
        private string _qty = "Qty: {N}";
        private string _queue = "Queue: {N}";
        private string _targetProfit = "TP: {N}";
        private string _stopLoss = "SL: {N}";
        private string _stopLimit = "SL: {N}";
        private string _points = "{Points}";
        private string _ticks = "{Ticks}";
        #endregion
    }
}
