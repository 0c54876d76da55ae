/*
 * Holds the symbol chosen for the change-symbol hotkey and saves it as the symbol's business
 * object info, resolving it back to a live symbol through Core on load.
 */
using System.Linq;
using System.Xml.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Serialization;
using TradingPlatform.BusinessLayer.Utils;

namespace TradingPlatform.PresentationLayer.Plugins.Hotkeys.Custom.Collection;

public sealed class ChangeSymbolCustomHotkeyInformation : CustomHotkeyInformation
{
    private Symbol _symbol;


    public Symbol Symbol
    {
        get => _symbol;
        set => _symbol = value;
    }

    public override bool HasSettings => false;

    public override bool HasErrors => Symbol == null;


    public ChangeSymbolCustomHotkeyInformation(NativeKey key, NativeModifierKeys modifiers, string name, string id) : base(key, modifiers, CustomHotkeysType.ChangeSymbol, name, id)
    {
    }

    public override XElement ToXElement()
    {
        XElement element = base.ToXElement();

        if (Symbol != null)
        {
            // The info's own XML goes inside a Symbol element as its child.
            element.Add(new XElement(nameof(Symbol), Symbol.CreateInfo().ToXElement()));
        }

        return element;
    }

    public override void FromXElement(XElement element, DeserializationInfo deserializationInfo)
    {
        base.FromXElement(element, deserializationInfo);

        var symbolElement = element.Element(nameof(Symbol))?.Elements();

        // A missing Symbol element, or one with no children, leaves the current symbol unchanged;
        // only the first child is read.
        if (symbolElement != null && symbolElement.Any())
        {
            var symbolInfo = new BusinessObjectInfo();
            symbolInfo.FromXElement(symbolElement.First(), deserializationInfo);

            // HasErrors afterwards depends on whether GetSymbol returned a symbol for this info.
            Symbol = Core.Instance.GetSymbol(symbolInfo);
        }
    }
}
