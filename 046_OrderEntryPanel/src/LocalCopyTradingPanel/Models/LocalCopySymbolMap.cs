/*
 * Stores one mapping entry (an enabled flag with a parent and a child symbol) and persists it
 * through the platform settings interface. The Settings getter emits three items hidden behind a
 * settings button, and the setter keeps the current value for any name it cannot find.
 * UpdateSymbols looks up each non-null symbol again through Core by its info. Clone copies the
 * three property values, so the clone refers to the same Symbol objects.
 */
using System;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;

namespace LocalCopyTradingPanel.Models;

/// <summary>
/// Represents a mapping between a parent symbol and a child symbol.
/// </summary>
public class LocalCopySymbolMap : ICustomizable, ICloneable
{
    private const string EnabledSettingName = "enabled";
    private const string ParentSymbolSettingName = "parentSymbol";
    private const string ChildSymbolSettingName = "childSymbol";

    #region Properties

    /// <summary>
    /// Find out whether this mapping entry is applied when mapping symbols.
    /// </summary>
    public bool Enabled
    {
        get;
        set;
    }

    /// <summary>
    /// Trading symbol in the main platform environment.
    /// </summary>
    public Symbol ParentSymbol
    {
        get;
        set;
    }

    /// <summary>
    /// Trading symbol in the platform environment of the trade copier.
    /// </summary>
    public Symbol ChildSymbol
    {
        get;
        set;
    }

    #endregion Properties


    #region IMap

    public IList<SettingItem> Settings
    {
        get => [
            new SettingItemBoolean(EnabledSettingName, Enabled)
            {
                VisibilityMode = VisibilityMode.HiddenWithSettingsButton,
            },
            new SettingItemSymbol(ParentSymbolSettingName, ParentSymbol)
            {
                VisibilityMode = VisibilityMode.HiddenWithSettingsButton,
            },
            new SettingItemSymbol(ChildSymbolSettingName, ChildSymbol)
            {
                 VisibilityMode = VisibilityMode.HiddenWithSettingsButton,
            }
        ];

        set
        {
            // A missing name keeps the current value, so a partial list changes only the entries
            // it contains.
            Enabled = value.GetValueOrDefault(Enabled, EnabledSettingName);
            ParentSymbol = value.GetValueOrDefault(ParentSymbol, ParentSymbolSettingName);
            ChildSymbol = value.GetValueOrDefault(ChildSymbol, ChildSymbolSettingName);
        }
    }

    #endregion IMap


    #region Methods

    public void UpdateSymbols()
    {
        if (ParentSymbol is not null)
        {
            // The symbol is rebuilt from its info so that the map holds the instance Core
            // currently returns rather than the object read earlier. A null symbol stays null.
            ParentSymbol = Core.Instance.GetSymbol(ParentSymbol.CreateInfo());
        }

        if (ChildSymbol is not null)
        {
            ChildSymbol = Core.Instance.GetSymbol(ChildSymbol.CreateInfo());
        }
    }

    #endregion


    #region Constructors

    public LocalCopySymbolMap()
    {

    }

    /// <summary>
    /// Private copy constructor, used only by Clone.
    /// </summary>
    private LocalCopySymbolMap(LocalCopySymbolMap origin)
    {
        Enabled = origin.Enabled;
        ParentSymbol = origin.ParentSymbol;
        ChildSymbol = origin.ChildSymbol;
    }

    public object Clone()
    {
        return new LocalCopySymbolMap(this);
    }

    #endregion Constructors
}
