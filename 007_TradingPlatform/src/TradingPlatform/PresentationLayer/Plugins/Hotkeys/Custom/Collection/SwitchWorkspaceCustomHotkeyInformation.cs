/*
 * Stores the target workspace of a switch-workspace hotkey by name only and resolves it against
 * the application's current workspaces whenever it is asked for. The name is the only value this
 * class writes to and reads from XML.
 */
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Serialization;

namespace TradingPlatform.PresentationLayer.Plugins.Hotkeys.Custom.Collection;

/// <summary>
/// Class represents switch workspace Hotkeys information.
/// </summary>
public sealed class SwitchWorkspaceCustomHotkeyInformation : CustomHotkeyInformation
{
    private string _selectedWorkspaceName;

    /// <inheritdoc cref="CustomHotkeyInformation"/>
    public SwitchWorkspaceCustomHotkeyInformation(NativeKey key, NativeModifierKeys modifiers, string name, string id)
        : base(key, modifiers, CustomHotkeysType.SwitchWorkspace, name, id)
    { }

    #region Properties

    public string SelectedWorkspaceName
    {
        get => this._selectedWorkspaceName;
        set => this._selectedWorkspaceName = value;
    }

    /// <summary>
    /// The first workspace whose name equals the stored one exactly wins. No match gives null,
    /// which also makes HasErrors true.
    /// </summary>
    public IWorkspace SelectedWorkspace => Application.Instance.Workspaces.FirstOrDefault(a => a.Name.Equals(this.SelectedWorkspaceName));
    public override bool HasSettings => false;

    public override bool HasErrors => this.SelectedWorkspace == null;

    #endregion

    public IList<IWorkspace> GetAvailableWorkspaces()
    {
        // Returns a new list copied from the current workspaces, so later changes to the
        // workspaces don't alter it.
        var allAvailable = Application.Instance.Workspaces.ToList();

        return allAvailable;
    }

    #region Public methods

    /// <inheritdoc cref="CustomHotkeyInformation.ToXElement" />
    public override XElement ToXElement()
    {
        var customHotkeyParameterNode = base.ToXElement();
        // The name element is written even when no workspace matches it.
        customHotkeyParameterNode.Add(new XElement(CCustomHotkeysParameters.SelectedWorkspaceName, this.SelectedWorkspaceName));

        return customHotkeyParameterNode;
    }

    /// <inheritdoc cref="CustomHotkeyInformation.FromXElement" />
    public override void FromXElement(XElement element, DeserializationInfo deserializationInfo)
    {
        base.FromXElement(element, deserializationInfo);

        var nodeSelectedWorkspaceName = element.Element(CCustomHotkeysParameters.SelectedWorkspaceName);
        // A missing element keeps the name already set.
        if (nodeSelectedWorkspaceName != null)
            this.SelectedWorkspaceName = nodeSelectedWorkspaceName.Value;
        
    }

    #endregion Public methods
}
