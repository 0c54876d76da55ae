/*
 * Holds one alert message: its text, an optional cancel button label, and its flatten and cancel
 * callbacks.
 */
using System;

namespace TorbeNia
{
    internal class ZalvimexPLAlertMessageItem
    {
        public string TrigerValue { get; set; }
        public string Text { get; set; }
        public Action OnFlattenHandler { get; set; }
        public Action OnCancelHandler { get; set; }
        public string CustomCancelButtonText { get; set; }
    }
}
