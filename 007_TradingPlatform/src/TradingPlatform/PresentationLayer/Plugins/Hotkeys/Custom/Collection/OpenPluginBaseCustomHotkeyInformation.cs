/*
 * Base for hotkeys that open a plugin; it stores the chosen plugin by name and resolves the plugin
 * object only when it is first read. Subclasses supply the list to search through
 * GetAvailablePlugins. Saving writes the name and loading restores only the name. The first later
 * read of SelectedPlugin then looks the plugin up.
 */
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Serialization;

namespace TradingPlatform.PresentationLayer.Plugins.Hotkeys.Custom.Collection;

public abstract class OpenPluginBaseCustomHotkeyInformation : CustomHotkeyInformation
{
    private string _pluginName;
    private IPluginInfoBase _selectedPlugin;

    public abstract IList<IPluginInfoBase> GetAvailablePlugins();

    public IPluginInfoBase SelectedPlugin
    {
        get
        {
            // Looked up once and cached; matching is exact on Name and the first match wins. With
            // no match the result stays null, so the next read searches again.
            if (_selectedPlugin == null && !string.IsNullOrEmpty(_pluginName))
            {
                IList<IPluginInfoBase> plugins = GetAvailablePlugins();

                _selectedPlugin = plugins.FirstOrDefault(x => x.Name.Equals(_pluginName));
            }

            return _selectedPlugin;
        }
        set
        {
            _selectedPlugin = value;
            _pluginName = value?.Name;
        }
    }

    public override bool HasSettings => false;

    public override bool HasErrors => SelectedPlugin == null;


    public OpenPluginBaseCustomHotkeyInformation(string pluginName, NativeKey key, NativeModifierKeys modifiers, CustomHotkeysType type, string name, string id) : base(key, modifiers, type, name, id)
    {
        _pluginName = pluginName;
    }

    public override XElement ToXElement()
    {
        XElement element = base.ToXElement();

        // Using the stored name as a fallback keeps a loaded name in the saved XML even when no
        // matching plugin is found.
        string pluginName = SelectedPlugin?.Name ?? _pluginName;

        if (!string.IsNullOrEmpty(pluginName))
        {
            element.Add(new XElement(nameof(SelectedPlugin), pluginName));
        }

        return element;
    }

    public override void FromXElement(XElement element, DeserializationInfo deserializationInfo)
    {
        base.FromXElement(element, deserializationInfo);

        XElement selectedPluginElement = element.Element(nameof(SelectedPlugin));

        if (selectedPluginElement != null)
        {
            _pluginName = selectedPluginElement.Value;
        }
    }
}
