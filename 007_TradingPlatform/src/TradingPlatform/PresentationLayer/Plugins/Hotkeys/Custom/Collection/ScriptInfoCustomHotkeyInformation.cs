/*
 * Binds a hotkey to a script and keeps an editable copy of that script's settings. Setting
 * ScriptInfo to a script with a different key replaces the settings with copies of its defaults,
 * and incoming Settings are merged into that list. Only the script's key is written to XML, and
 * subclasses turn it back into a script through GetScriptInfoByStringId.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Plugins.Hotkeys.Custom.Collection;

/// <summary>
/// Base class for Hotkeys information bound to a script.
/// </summary>
public abstract class ScriptInfoCustomHotkeyInformation<TScriptInfo>: CustomHotkeyInformation
    where TScriptInfo : ScriptInfo
{
    private TScriptInfo _scriptInfo;
    private List<SettingItem> _settings;

    protected abstract TScriptInfo GetScriptInfoByStringId(string scriptKey);

    #region Properties

    public TScriptInfo ScriptInfo
    {
        get => this._scriptInfo;
        set
        {
            // Reassigning a script with the same key keeps the edited settings instead of
            // resetting them.
            if (this._scriptInfo != null && this._scriptInfo.Key.Equals(value.Key))
                return;

            this._scriptInfo = value;
            this._settings = this._scriptInfo?.Settings.Select(a => a.GetCopy()).ToList() ?? new List<SettingItem>();
        }
    }

    public override IList<SettingItem> Settings
    {
        get => this._settings;
        set
        {
            // A null or empty list is ignored. Other values are merged into the current list
            // through UpdateValues rather than replacing it.
            if (value == null || value.Count == 0)
                return;

            this._settings.UpdateValues(value);
        }
    }

    public override bool HasErrors => this.ScriptInfo == null;

    #endregion

    #region ClassLifeCycle

    public ScriptInfoCustomHotkeyInformation(NativeKey key, NativeModifierKeys modifiers, CustomHotkeysType type, string name, string id)
        : base(key, modifiers, type, name, id)
    {
        // Starting with an empty list lets Settings be read and merged before any script is
        // chosen.
        this._settings = [];
    }

    #endregion ClassLifeCycle

    #region Public methods

    /// <inheritdoc cref="CustomHotkeyInformation.ToXElement" />
    public override XElement ToXElement()
    {
        var customHotkeyParameterNode = base.ToXElement();

        if (this.ScriptInfo != null)
            customHotkeyParameterNode.Add(new XElement(CCustomHotkeysParameters.ScriptInfoKey, this.ScriptInfo.Key.ToString()));

        return customHotkeyParameterNode;
    }

    /// <inheritdoc cref="CustomHotkeyInformation.FromXElement" />
    public override void FromXElement(XElement element, DeserializationInfo deserializationInfo)
    {
        var nodeScriptInfoKey = element.Element(CCustomHotkeysParameters.ScriptInfoKey);
        if (nodeScriptInfoKey != null)
        {
            // The script is resolved before the base call, so settings the base may apply land in
            // this script's list instead of being wiped by a later ScriptInfo change. An unknown
            // key leaves ScriptInfo unchanged.
            var strategyInformation = this.GetScriptInfoByStringId(nodeScriptInfoKey.Value);
            if (strategyInformation != null)
                this.ScriptInfo = strategyInformation;
        }
        
        base.FromXElement(element, deserializationInfo);
    }

    #endregion Public methods
}
