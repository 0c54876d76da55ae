/*
 * Adds a filter layer over the platform's custom action. A stored filter type decides whether an
 * invocation uses a saved symbol, the symbol derived from the target, or no symbol at all.
 * GetActionSymbol and InvokeAction route each call to one of two virtual Invoke overloads that
 * subclasses override. The filter type and the selected symbol are saved and restored through
 * Settings and carried over by the copy constructor.
 */
using System.Collections.Generic;
using System.ComponentModel;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Controls;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.CustomActions;
using TradingPlatform.PresentationLayer.Plugins.CustomActions;
using CustomActionType = TradingPlatform.PresentationLayer.Plugins.CustomActions.CustomActionType;

namespace Dallanix.Plugins.Obveno.CustomActions;

internal abstract class CustomActionBase : Controls.CustomActionBase
{
    public const string FilterTypeProperty = "FilterType";

    public const string SelectedSymbolProperty = "SelectedSymbol";

    private Symbol _selectedSymbol;

    private CustomActionFilterType _filterType;

    protected CustomActionBase(ICustomActionContext context)
        : base(context)
    {
    }

    protected CustomActionBase(CustomActionBase original)
        : base(original)
    {
        // Subclass Clone methods go through this constructor, so a clone keeps the original's
        // filter type and saved symbol.
        _selectedSymbol = original._selectedSymbol;
        _filterType = original._filterType;
    }

    protected override Symbol GetActionSymbol(object target)
    {
        // With SpecificSymbol the target is ignored and the saved symbol is returned. That symbol
        // is null if none was ever set.
        if (_filterType == CustomActionFilterType.SpecificSymbol)
        {
            return _selectedSymbol;
        }
        return base.GetActionSymbol(target);
    }

    protected override void InvokeAction(Symbol onInstrument)
    {
        // Universal calls the parameterless overload and drops onInstrument. Every other filter
        // type goes to Invoke(Symbol).
        if (_filterType == CustomActionFilterType.Universal)
        {
            Invoke();
        }
        else
        {
            Invoke(onInstrument);
        }
    }

    /// <summary>
    /// Both overloads default to doing nothing. A subclass that overrides only one does nothing on
    /// the other filter branch.
    /// </summary>
    protected virtual void Invoke()
    {
    }

    protected virtual void Invoke(Symbol symbol)
    {
    }

    [Browsable(false)]
    public override IList<SettingItem> Settings
    {
        get
        {
            IList<SettingItem> settings = base.Settings;
            // The enum is stored as its integer value. The setter casts it back.
            settings.Add(new SettingItemInteger(Strings.FilterType, (int)_filterType, 0));
            settings.Add(new SettingItemSymbol(Strings.SelectedSymbol, _selectedSymbol, 0));
            return settings;
        }
        set
        {
            base.Settings = value;
            // The base settings are applied first. A missing item, or one of another type, leaves
            // the current field unchanged.
            SettingItemInteger settingItemInteger = value.GetItemByName(Strings.FilterType) as SettingItemInteger;
            if (settingItemInteger != null)
            {
                _filterType = (CustomActionFilterType)settingItemInteger.Value;
            }
            SettingItemSymbol settingItemSymbol = value.GetItemByName(Strings.SelectedSymbol) as SettingItemSymbol;
            if (settingItemSymbol != null)
            {
                _selectedSymbol = (Symbol)settingItemSymbol.Value;
            }
        }
    }

    public static new IList<SettingItem> DefaultSettings
    {
        get
        {
            IList<SettingItem> defaultSettings = Controls.CustomActionBase.DefaultSettings;
            // The filter type defaults to the integer 0, and no symbol is preselected.
            defaultSettings.Add(new SettingItemInteger(Strings.FilterType, 0, 0));
            defaultSettings.Add(new SettingItemSymbol(Strings.SelectedSymbol, null, 0));
            return defaultSettings;
        }
    }
}
