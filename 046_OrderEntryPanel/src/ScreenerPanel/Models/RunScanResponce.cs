/*
 * Carries the result of a screener scan: matched symbols, a response type, a confirmation message
 * settable only inside the assembly, and operand values as an array of names plus a nested
 * string-keyed map of objects.
 */
using Newtonsoft.Json;
using ScreenerPanel.Enums;
using System.Collections.Generic;
using System.Text.Json;
using System.Text.Json.Serialization;
using TradingPlatform.BusinessLayer;

namespace ScreenerPanel.Models
{
    internal class RunScanResponce
    {
        public IList<Symbol> Symbols { get; set; }
        public RunScanResponceType Type { get; set; }
        public string ConfirmationMessage { get; internal set; }
        public ScanResponceOperandValuesCollection OperandValues { get; set; }
    }

    internal class ScanResponceOperandValuesCollection
    {
        public string[] OperandNames { get; set; }

        public IDictionary<string, IDictionary<string, object>> OperandValuesBySymbol { get; set; }
    }
}
