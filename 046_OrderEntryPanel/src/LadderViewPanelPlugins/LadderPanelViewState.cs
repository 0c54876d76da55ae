/*
 * Holds seven boolean display flags for a ladder panel, plus one flag that records whether those
 * seven were ever captured. Set records all seven at once and marks the state as saved, and Reset
 * clears every flag back to false, the saved marker included. The Settings property exposes the
 * same eight values as named boolean setting items and reads them back by those names, so a list
 * taken from the getter and passed to the setter restores the object.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;

namespace LadderViewPanelPlugins;

internal class LadderPanelViewState : ICustomizable
{
    public bool ShowOE { get; private set; }
    public bool ShowBottomTotalBar { get; private set; }
    public bool ShowLevel1ToolBar { get; private set; }
    public bool ShowTableHeader { get; private set; }
    public bool ShowTopToolBar { get; private set; }
    /// <summary>
    /// This flag and DayMapVisible have internal setters, so code in the assembly can change them
    /// one at a time without going through Set, and doing so leaves HasSavedState unchanged.
    /// </summary>
    public bool ShowPositionBar { get; internal set; }
    public bool DayMapVisible { get; internal set; }
    /// <summary>
    /// True only after Set, or when a restored settings list carries true under this name; Reset
    /// and a fresh instance both leave it false.
    /// </summary>
    public bool HasSavedState { get; private set; }
    /// <summary>
    /// Parameters arrive in a different order from the properties: showToolbar comes before
    /// showTableHeader. Each one is assigned by name, so swapping two arguments at a call site
    /// silently swaps the two flags.
    /// </summary>
    internal void Set(bool showOe, bool showTotalBar, bool level1PanelVisible, bool showToolbar, bool showTableHeader, bool showPositionBar,
        bool dayMapVisible)
    {
        ShowOE = showOe;
        ShowBottomTotalBar = showTotalBar;
        ShowLevel1ToolBar = level1PanelVisible;
        ShowTopToolBar = showToolbar;
        ShowTableHeader = showTableHeader;
        ShowPositionBar = showPositionBar;
        DayMapVisible = dayMapVisible;
        HasSavedState = true;
    }

    /// <summary>
    /// Clears the saved marker as well, so after Reset the object reads the same as a new one.
    /// </summary>
    internal void Reset()
    {
        ShowOE = false;
        ShowBottomTotalBar = false;
        ShowLevel1ToolBar = false;
        ShowTopToolBar = false;
        ShowTableHeader = false;
        ShowPositionBar = false;
        DayMapVisible = false;
        HasSavedState = false;
    }

    /// <summary>
    /// Each item is named with nameof of its property. Renaming a property therefore renames its
    /// key, and the setter will no longer find a value stored under the old name.
    /// </summary>
    public IList<SettingItem> Settings
    {
        // Builds a new list on every read from the current values, so changing the returned list
        // does not change this object.
        get => new List<SettingItem>
        {
            new SettingItemBoolean(nameof(ShowOE), ShowOE),
            new SettingItemBoolean(nameof(ShowBottomTotalBar), ShowBottomTotalBar),
            new SettingItemBoolean(nameof(ShowLevel1ToolBar), ShowLevel1ToolBar),
            new SettingItemBoolean(nameof(ShowTableHeader), ShowTableHeader),
            new SettingItemBoolean(nameof(ShowTopToolBar), ShowTopToolBar),
            new SettingItemBoolean(nameof(ShowPositionBar), ShowPositionBar),
            new SettingItemBoolean(nameof(DayMapVisible), DayMapVisible),
            new SettingItemBoolean(nameof(HasSavedState), HasSavedState),
        };
        set
        {
            // Items are looked up by name, so their order in the incoming list does not matter.
            var settingsDictionary = new SettingsHolder(value);
            // A key that is missing or holds a non-bool value is skipped and leaves the current
            // flag as it was; an empty list changes nothing.
            if (settingsDictionary.TryGetValue(nameof(ShowOE), out var settingItem) && settingItem.Value is bool showOe)
                ShowOE = showOe;
            if (settingsDictionary.TryGetValue(nameof(ShowBottomTotalBar), out settingItem) && settingItem.Value is bool showBottomTotalBar)
                ShowBottomTotalBar = showBottomTotalBar;
            if (settingsDictionary.TryGetValue(nameof(ShowLevel1ToolBar), out settingItem) && settingItem.Value is bool showLevel1ToolBar)
                ShowLevel1ToolBar = showLevel1ToolBar;
            if (settingsDictionary.TryGetValue(nameof(ShowTableHeader), out settingItem) && settingItem.Value is bool showTableHeader)
                ShowTableHeader = showTableHeader;
            if (settingsDictionary.TryGetValue(nameof(ShowTopToolBar), out settingItem) && settingItem.Value is bool showTopToolBar)
                ShowTopToolBar = showTopToolBar;
            if (settingsDictionary.TryGetValue(nameof(ShowPositionBar), out settingItem) && settingItem.Value is bool showPositionBar)
                ShowPositionBar = showPositionBar;
            if (settingsDictionary.TryGetValue(nameof(DayMapVisible), out settingItem) && settingItem.Value is bool dayMapVisible)
                DayMapVisible = dayMapVisible;
            // The saved marker is restored as it was stored rather than set to true, so a list
            // taken after Reset restores it as false.
            if (settingsDictionary.TryGetValue(nameof(HasSavedState), out settingItem) && settingItem.Value is bool hasSavedState)
                HasSavedState = hasSavedState;
        }
    }
}
