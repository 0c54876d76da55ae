/*
 * Holds the symbol list chosen for the apply-symbol-list hotkey, keeping both the list object and
 * its name so a list can be saved and loaded by name alone.
 */
using System.Linq;
using System.Xml.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Serialization;

namespace TradingPlatform.PresentationLayer.Plugins.Hotkeys.Custom.Collection;

public sealed class ApplySymbolListCustomHotkeyInformation : CustomHotkeyInformation
{
    private string _symbolListName;
    private SymbolList _list;

    public SymbolList SelectedSymbolList
    {
        get
        {
            // Resolves the list lazily from the name: it takes the first list in
            // Core.Instance.SymbolList with an exactly equal name and caches it once found; while
            // no list matches it stays null and the next read searches again.
            if (_list == null && !string.IsNullOrEmpty(_symbolListName))
            {
                _list = GetAvailableSymbolLists().FirstOrDefault(x => x.Name.Equals(_symbolListName));
            }

            return _list;
        }
        set
        {
            _list = value;
            _symbolListName = value?.Name;
        }
    }

    public override bool HasSettings => false;

    public override bool HasErrors => SelectedSymbolList == null;


    public ApplySymbolListCustomHotkeyInformation(NativeKey key, NativeModifierKeys modifiers, string name, string id) : base(key, modifiers, CustomHotkeysType.ApplySymbolList, name, id)
    {
    }

    public SymbolList[] GetAvailableSymbolLists()
    {
        return Core.Instance.SymbolList;
    }

    public override XElement ToXElement()
    {
        XElement element = base.ToXElement();

        // Falls back to the stored name, so a name read from XML is saved again even when no such
        // list is currently available.
        string listName = SelectedSymbolList?.Name ?? _symbolListName;

        if (!string.IsNullOrEmpty(listName))
        {
            element.Add(new XElement(nameof(SelectedSymbolList), listName));
        }

        return element;
    }

    public override void FromXElement(XElement element, DeserializationInfo deserializationInfo)
    {
        base.FromXElement(element, deserializationInfo);

        XElement symbolListElement = element.Element(nameof(SelectedSymbolList));

        if (symbolListElement != null)
        {
            // Only the name is restored here; the list object is looked up on the next read of
            // SelectedSymbolList.
            _symbolListName = symbolListElement.Value;
        }
    }
}
