#nullable enable

using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.ContextMenu;
using TradingPlatform.PresentationLayer.Plugins.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking.EventArgs;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking.Models.Scopes;
using TradingPlatform.PresentationLayer.Renderers.Toolbar;

namespace TradingPlatform.PresentationLayer.Plugins.Services.Linking;

/// <summary>
/// Joins a window to a colour group. Windows with the same colour share the value of each selected
/// scope; the first window to join a group supplies that value.
/// </summary>
public class LinkingPluginService :
    IPluginService,
    IDisposable,
    IHeaderContextMenuBuilder,
    ICustomizable
{
    //=========================================================================
    //
    // Members
    //
    //=========================================================================
    // Settings ================================================================
    private LinkingScope[] allowedScopes;
    /// <summary>
    /// Scopes that follow the group. This is always a subset of what the AllowedScopes setter or
    /// the saved settings put in.
    /// </summary>
    private readonly HashSet<LinkingScope> selectedScopes;

    // Linking properties ======================================================
    private LinkingColor? selectedColor = null;

    // Privates ================================================================
    private EventHandler<LinkingEntityEventArgs>? linkingStateChanged = null;
    private IPlugin? plugin;
    private ILinkable? linkable;
    private ILinkingArgumentProvider? argumentProvider;
    private ILinkingArgumentHandler? argumentHandler;
    private WindowCaptionRenderer? captionRenderer;
    private IHTMLNativeControl? browser;
    private bool isApplyingNow;



    //=========================================================================
    //
    // Properties
    //
    //=========================================================================
    // Service =================================================================
    public LinkingScope[] AllowedScopes
    {
        get => allowedScopes;
        set
        {
            allowedScopes = value;
            selectedScopes.Clear();

            // With one allowed scope the menu shows no scope items, so that scope must be selected
            // or the window could never link.
            if (AllowedScopes.Length == 1)
            {
                selectedScopes.Add(AllowedScopes[0]);
            }
            else
            {
                foreach (var linkingScope in allowedScopes)
                {
                    if (linkingScope.IsEnabledByDefault)
                    {
                        selectedScopes.Add(linkingScope);
                    }
                }
            }
        }
    }

    public LinkingColor? SelectedColor
    {
        get => selectedColor;
        // Only a real change applies anything. Before the plugin reaches InitializeApplication the
        // colour is just stored, and OnPluginStateChanged applies it later.
        set
        {
            if (selectedColor == value)
            {
                return;
            }

            var previousColor = selectedColor;
            selectedColor = value;

            if (plugin.PluginState < PluginState.InitializeApplication)
            {
                return;
            }

            UpdateLinking(selectedColor, previousColor);
        }
    }

    /// <summary>
    /// ToArray copies the set, so later scope clicks leave this snapshot unchanged.
    /// </summary>
    public LinkingState LinkingState => new LinkingState(SelectedColor, selectedScopes.ToArray(), isApplyingNow);



    //=========================================================================
    //
    // Events
    //
    //=========================================================================
    // EventHandler.Events =============================================
    public event EventHandler<LinkingEntityEventArgs>? LinkingStateChanged
    {
        add => linkingStateChanged += value;
        remove => linkingStateChanged -= value;
    }



    //=========================================================================
    //
    // Constructors & Destructors
    //
    //=========================================================================
    //==================================================================
    // Constructor
    public LinkingPluginService()
    {
        // Must be created before AllowedScopes is assigned, because that setter clears and refills
        // this set.
        selectedScopes = [];
        AllowedScopes = [LinkingScope.Symbol];
    }



    //=========================================================================
    //
    // Methods
    //
    //=========================================================================
    // Presentations ===========================================================
    //==================================================================
    // IPluginService.Initialize
    public void Initialize(IPlugin plugin)
    {
        // The service cannot work without ILinkable. The argument provider and handler are
        // optional and checked per call.
        linkable = plugin as ILinkable;

        if (linkable is null)
        {
            throw new InvalidOperationException($"{plugin.Name} should be IPlugin and ILinkable in the same time");
        }

        argumentProvider = plugin as ILinkingArgumentProvider;
        argumentHandler = plugin as ILinkingArgumentHandler;
        this.plugin = plugin;
        this.plugin.StateChanged += OnPluginStateChanged;

        // Only Plugin exposes a caption and window browser. For other plugins, colour changes
        // still link but show nothing.
        if (this.plugin is Plugin presentationPlugin)
        {
            captionRenderer = presentationPlugin.CaptionRenderer;
            browser = presentationPlugin.Window?.Browser;
        }

        // These are application-wide events, so Dispose must remove them or the window's service
        // stays subscribed after it closes.
        Application.Instance.Linking.StateChanged += OnLinkingStateChanged;
        Application.Instance.Linking.ColorUpdated += OnLinkingColorUpdated;
        Application.Instance.Linking.ColorRemoved += OnLinkingColorRemoved;
    }

    //==================================================================
    // Actions
    public void UseTableAsSource()
    {
#if AREA_TABLE // the table renderer is not in the build yet: no plugin is a table plugin
        // Selection events make this window a source: each change in the table is published to its
        // group.
        if (plugin is not ITablePlugin tablePlugin)
        {
            throw new InvalidOperationException("LinkingPluginService should be used by table or analytic plugins to use their selection as a source");
        }

        // The table exists only after initialization, so calling this earlier throws instead of
        // silently never subscribing.
        if (tablePlugin.Table is null)
        {
            throw new InvalidOperationException("Please call this method after plugin has been initialized and table has been created");
        }

        tablePlugin.Table.SelectionChanged += OnTableSelectionChanged;
#else
        throw new InvalidOperationException("LinkingPluginService should be used by table or analytic plugins to use their selection as a source");
#endif
    }



    //=========================================================================
    //
    // From interfaces
    //
    //=========================================================================
    // IDisposable =============================================================
    public void Dispose()
    {
        Application.Instance.Linking.StateChanged -= OnLinkingStateChanged;
        Application.Instance.Linking.ColorUpdated -= OnLinkingColorUpdated;
        Application.Instance.Linking.ColorRemoved -= OnLinkingColorRemoved;

        if (plugin is not null)
        {
            plugin.StateChanged -= OnPluginStateChanged;
            plugin = null;
        }

        captionRenderer = null;
        browser = null;
    }



    // IHeaderContextMenuBuilder ===============================================
    void IHeaderContextMenuBuilder.BuildContextMenu(List<NativeMenuItem> items)
    {
        var items2 = new List<NativeMenuItem>();

        // Scope items appear only when there is a choice. This matches the single-scope rule in
        // the AllowedScopes setter.
        if (AllowedScopes.Length > 1)
        {
            items2.AddRange(AllowedScopes.Select(CreateScopeMenuItem));
            items2.Add(new NativeMenuSeparator());
        }

        items2.Add(
            new NativeMenuItem
            {
                Text = loc._("Choose linking range..."),
                Action = OnChooseLinkingRangeClick,
            });

        items2.Add(new NativeMenuSeparator());

        items2.Add(
            new NativeMenuItem
            {
                Text = loc._("Disabled"),
                IsCheckable = true,
                Checked = SelectedColor == null,
                Action = OnColorClick,
            });

        items2.AddRange(Application.Instance.Linking.AllColors.Select(CreateColorMenuItem));

        // Inserted at index 0 so Linking is the first entry of the header menu.
        items.Insert(0, new NativeMenuItem
        {
            Text = loc._("Linking"),
            Items = items2,
        });
    }

    // OnClick.Handlers ========================================================
    private void OnColorClick(NativeMenuItem item)
    {
        // The Disabled item has no Tag, so it sets the colour to null.
        SelectedColor = item.Tag as LinkingColor;
    }

    private void OnScopeClick(NativeMenuItem item)
    {
        var scope = (LinkingScope)item.Tag;
        var previousScopes = selectedScopes.ToArray();

        // Checked is read as the state after the click. A newly added scope takes the group's
        // value at once. A removed scope just stops following the group.
        if (item.Checked)
        {
            selectedScopes.Add(scope);

            if (SelectedColor is not null)
            {
                ApplyScope(SelectedColor, scope);
            }
        }
        else
        {
            selectedScopes.Remove(scope);
        }

        RaiseScopesChanged(previousScopes);
    }

    private void OnChooseLinkingRangeClick(NativeMenuItem item)
    {
        Application.Instance.SendCommand(new ApplicationCommandOpenPlugin { Name = this.GetType().Name });
    }



    // ICustomizable ===========================================================
    public IList<SettingItem> Settings
    {
        get
        {
            var settings = new List<SettingItem>
            {
                new SettingItemString("Linking Color", SelectedColor?.Name),
            };

            // The scope group is saved only when scopes can be chosen. The setter reads it under
            // the same condition.
            if (AllowedScopes.Length > 1)
            {
                settings.Add(new SettingItemGroup("Linking Scopes", selectedScopes.Select(scope => new SettingItemString(scope.Name, scope.Id)).ToList<SettingItem>()));
            }

            return settings;
        }
        set
        {
            // An int colour is taken as one-based. For example, 3 selects AllColors[2]; 0 or 1
            // clears the colour; values past the end clamp to the last colour.
            if (value.TryGetValue("Linking Color", out int colorIndex))
            {
                colorIndex--;
                colorIndex = Math.Max(0, colorIndex);
                colorIndex = Math.Min(colorIndex, Application.Instance.Linking.AllColors.Length - 1);

                SelectedColor = colorIndex > 0 ? Application.Instance.Linking.AllColors[colorIndex] : null;
            }
            else if (value.TryGetValue("Linking Color", out string colorName))
            {
                SelectedColor = Application.Instance.Linking.AllColors.FirstOrDefault(color => color.Name == colorName);
            }

            if (AllowedScopes.Length > 1 && value.TryGetValue("Linking Scopes", out IList<SettingItem> scopesValues))
            {
                // Scopes are stored by Id. Empty or unknown Ids are dropped, so the restored set
                // may be smaller than the saved one.
                selectedScopes.Clear();
                foreach (var scopesValue in scopesValues)
                {
                    var scopeId = scopesValue.Value.ToString();

                    if (string.IsNullOrEmpty(scopeId))
                    {
                        continue;
                    }

                    var scope = Application.Instance.Linking.AllScopes.FirstOrDefault(linkingScope => linkingScope.Id == scopeId);

                    if (scope is not null)
                    {
                        selectedScopes.Add(scope);
                    }
                }
            }
        }
    }



    //=========================================================================
    //
    // Host application communication
    //
    //=========================================================================
    //==================================================================
    //==================================================================
    // Plugin.StateChanged.Handler
    private void OnPluginStateChanged(object? sender, PluginEventArgs args)
    {
        // Once the plugin reaches InitializeApplication, the colour stored earlier by the
        // SelectedColor setter is applied.
        if (args.CurrentState < PluginState.InitializeApplication)
        {
            return;
        }

        UpdateLinking(SelectedColor);
    }



    //==================================================================
    //==================================================================
    // Linking.StateChanged.Handler
    private void OnLinkingStateChanged(object? sender, LinkingParametersEventArgs args)
    {
        if (args.LinkingColor is null)
        {
            return;
        }

        // Only updates for this window's colour and one of its selected scopes are taken over.
        if (args.LinkingColor != SelectedColor || !this.selectedScopes.Contains(args.LinkingScope))
        {
            return;
        }

        HandleArgument(args.LinkingScope, args.Argument);
    }

    //==================================================================
    //==================================================================
    // Linking.ColorUpdated.Handler
    private void OnLinkingColorUpdated(object? sender, LinkingEventArgs args)
    {
        // A changed colour definition only needs repainting; the linked values stay as they are.
        if (args.LinkingColor is null || args.LinkingColor != SelectedColor)
        {
            return;
        }

        UpdateVisuals(SelectedColor);
    }

    //==================================================================
    //==================================================================
    // Linking.ColorRemoved.Handler
    private void OnLinkingColorRemoved(object? sender, LinkingEventArgs args)
    {
        if (args.LinkingColor is null || args.LinkingColor != SelectedColor)
        {
            return;
        }

        // Going through the setter clears the visuals and raises the change event, just as
        // choosing Disabled does.
        SelectedColor = null;
    }



    //=========================================================================
    //
    // Command helpers
    //
    //=========================================================================
    //==================================================================
    //==================================================================
    // Update
    private void UpdateLinking(LinkingColor? newColor, LinkingColor? previousColor = null)
    {
        // IsApplyingNow stays true while the group's values are pushed into the window. Anyone
        // reading LinkingState in that time can tell the change comes from linking. finally resets
        // it even if a step throws.
        try
        {
            isApplyingNow = true;

            ApplyColor(newColor);
            UpdateVisuals(newColor);
            RaiseColorChanged(previousColor);
        }
        finally
        {
            isApplyingNow = false;
        }
    }



    //==================================================================
    //==================================================================
    // Update.LinkingColor
    private void ApplyColor(LinkingColor? linkingColor)
    {
        // A null colour (Disabled) takes nothing from any group and seeds nothing.
        if (linkingColor is null)
        {
            return;
        }

        foreach (var linkingScope in selectedScopes)
        {
            ApplyScope(linkingColor, linkingScope);
        }
    }

    //==================================================================
    //==================================================================
    // Update.LinkingScope
    private void ApplyScope(LinkingColor linkingColor, LinkingScope linkingScope)
    {
        // If the group holds no value yet, this window seeds it with its own. Otherwise the window
        // adopts the group's value.
        if (!Application.Instance.Linking.TryGetLinkingState(linkingColor, linkingScope, out var argument))
        {
            if (TryGetArgument(linkingScope, out argument))
            {
                Application.Instance.Linking.UpdateLinkingState(linkingColor, linkingScope, argument);
            }
            return;
        }

        HandleArgument(linkingScope, argument);
    }

    //==================================================================
    //==================================================================
    // LinkingScope -> Argument
    private bool TryGetArgument(LinkingScope linkingScope, out object? argument)
    {
        argument = null;

        // The plugin's own provider wins. Only if it gives nothing are the built-in symbol and
        // account lookups used.
        if (argumentProvider?.TryGetLinkingArgument(linkingScope, out argument) is true)
        {
            return true;
        }

        switch (linkingScope)
        {
            case SymbolLinkingScope:
                if (linkable is ICurrentSymbol { CurrentSymbol: var currentSymbol })
                {
                    argument = currentSymbol;
                }
                break;
            case AccountLinkingScope:
                if (linkable is ICurrentAccount { CurrentAccount: var currentAccount })
                {
                    argument = currentAccount;
                }
                break;
        }

        // False when the window has no current symbol or account, so an empty value is never
        // published or seeded.
        return argument is not null;
    }



    //==================================================================
    //==================================================================
    // Argument -> LinkingScope
    private void HandleArgument(LinkingScope linkingScope, object? argument)
    {
        // try to handle argument by plugin
        if (argumentHandler?.HandleLinkingArgument(linkingScope, argument) is true)
        {
            // A plugin that handles the argument itself skips the default symbol and account
            // assignment.
            return;
        }

        // try to handle argument dynamically
        switch (linkingScope)
        {
            case SymbolLinkingScope:
                // Assigning only a different symbol avoids setting the same value again.
                if (linkable is ICurrentSymbol { CurrentSymbol: var currentSymbol } iCurrentSymbol &&
                    argument is Symbol argumentSymbol &&
                    !Equals(currentSymbol, argumentSymbol))
                {
                    iCurrentSymbol.CurrentSymbol = argumentSymbol;
                }
                break;
            case AccountLinkingScope:
                // An account is taken only if it is new and, when the window has a symbol, on that
                // symbol's connection.
                if (linkable is ICurrentAccount { CurrentAccount: var currentAccount } iCurrentAccount &&
                    argument is Account argumentAccount &&
                    !Equals(currentAccount, argumentAccount) &&
                    IsSameConnection(argumentAccount))
                {
                    iCurrentAccount.CurrentAccount = argumentAccount;
                }
                break;
        }
    }



    private void UpdateVisuals(LinkingColor? linkingColor)
    {
        // An empty style removes the background when linking is disabled.
        browser?.UpdateHtml(CSS.OrderPanelLinkingId, HtmlAction.SetAttributeStyle, linkingColor is not null ? "background-color: " + ColorTranslator.ToHtml(linkingColor.Color) : string.Empty);
        if (captionRenderer != null)
            captionRenderer.LinkingColor = linkingColor;
    }






    //=========================================================================
    //
    // Subscribers
    //
    //=========================================================================
    private void RaiseColorChanged(LinkingColor? previousLinkingColor)
    {
        // The sender is the linked plugin, not this service.
        linkingStateChanged.InvokeSafely(linkable, new LinkingEntityEventArgs
        {
            PreviousLinkingColor = previousLinkingColor,
            LinkingColor = SelectedColor,
            SelectedScopes = selectedScopes.ToArray(),
        });
    }

    private void RaiseScopesChanged(LinkingScope[] previousSelectedScopes)
    {
        linkingStateChanged.InvokeSafely(linkable, new LinkingEntityEventArgs
        {
            LinkingColor = SelectedColor,
            PreviousSelectedScopes = previousSelectedScopes,
            SelectedScopes = selectedScopes.ToArray(),
        });
    }



    //=========================================================================
    //
    // Eventhandler subscription
    //
    //=========================================================================
    //==================================================================
    //==================================================================
    // Table_SelectionChanged
    private void OnTableSelectionChanged(object? sender, System.EventArgs e)
    {
        // Every selected scope with a value is published. Scopes the window cannot supply are
        // skipped.
        foreach (var scope in selectedScopes)
        {
            if (TryGetArgument(scope, out var argument))
            {
                linkable.PublishLinking(scope, argument);
            }
        }
    }



    //=========================================================================
    //
    // Helpers
    //
    //=========================================================================
    private NativeMenuItem CreateScopeMenuItem(LinkingScope scope)
    {
        return new NativeMenuItem
        {
            Text = loc._(scope.Name),
            Tag = scope,
            IsCheckable = true,
            ClickType = NativeMenuClickType.Classic,
            Checked = selectedScopes.Contains(scope),
            Action = OnScopeClick,
        };
    }



    private NativeMenuItem CreateColorMenuItem(LinkingColor linkingColor)
    {
        return new NativeMenuItem
        {
            Text = linkingColor.Name,
            Tag = linkingColor,
            IsCheckable = true,
            Checked = SelectedColor == linkingColor,
            Action = OnColorClick,
        };
    }

    /// <summary>
    /// True when there is no current symbol, so an account is then accepted from any connection.
    /// </summary>
    private bool IsSameConnection(Account argumentAccount)
    {
        return linkable is not ICurrentSymbol { CurrentSymbol: { } currentSymbol } ||
            currentSymbol.ConnectionId == argumentAccount.ConnectionId;
    }
}
