/*
 * An operand whose Value is the ids of the symbols in one platform symbol list, chosen by list
 * name. Selecting a list through SelectedSymbolList refreshes Value, and the settings expose a
 * selector over every list name in Core. Cloning keeps the parameter name and a cloned list.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.Expressions;
using TradingPlatform.PresentationLayer.Plugins.ScreenerPanel.Models;

namespace ScreenerPanel.Models
{
    internal class CustomSymbolsCollectionOperand : ExpressionOperand, ICustomSymbolCollectionOperand
    {
        public string ParameterName { get; }

        public IEnumerable<string> Value { get; private set; }

        private SymbolList selectedSymbolList;

        internal SymbolList SelectedSymbolList
        {
            get => selectedSymbolList;
            private set
            {
                selectedSymbolList = value;
                // A null list, or a list without symbols, yields an empty id list rather than
                // null.
                Value = value?.Symbols?.Select(s => s.Id) ?? new List<string>();
            }
        }

        public CustomSymbolsCollectionOperand(string parameterName):base()
        {
            ParameterName = parameterName;
            // Starts on the first list the platform knows; when there is none, the selection is
            // null and Value is empty.
            SelectedSymbolList = Core.Instance.SymbolList.FirstOrDefault();
        }

        private CustomSymbolsCollectionOperand(CustomSymbolsCollectionOperand origin) : base(origin)
        {
            // The clone keeps the origin's name, kind and parameter name (it had none of them, so a condition on a
            // symbols list, which holds a clone, sent a list under no name and the scan failed).
            ParameterName = origin.ParameterName;
            // The base constructor has already pushed the origin's settings through the overridden
            // setter, which may match a Core list by name; this assignment then replaces that
            // selection with a clone of the origin's own list.
            SelectedSymbolList = origin.SelectedSymbolList?.Clone() as SymbolList;
        }

        public override IList<SettingItem> Settings
        {
            get => new List<SettingItem>
                {
                    new SettingItemSelector(nameof(Value),
                                            SelectedSymbolList?.Name,
                                            Core.Instance.SymbolList.Select(s => s.Name).ToList())
                    {
                        SeparatorGroup = new SettingItemSeparatorGroup("main"),
                        Text = Title
                    }
                };
            set
            {
                var valueItem = value.GetItemByName(nameof(Value));
                if (valueItem is SettingItemSelector si)
                {
                    // Names match case-insensitively under the invariant culture; when no list has
                    // the given name, the current selection stays as it was.
                    var selectedValue = Core.Instance.SymbolList.FirstOrDefault(l => l.Name.Equals(si.Value?.ToString(), StringComparison.InvariantCultureIgnoreCase));
                    if (selectedValue != null)
                    {
                        SelectedSymbolList = selectedValue;
                    }
                }
            }

        }

        public override object Clone()
        {
            return new CustomSymbolsCollectionOperand(this);
        }
    }
}
