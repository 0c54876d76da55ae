/*
 * Renders one plugin as an icon. Populating writes the short name and swaps the Templates group
 * class for the plugin's own group class, and visibility toggles the "HIDDEN" class. A left click
 * opens the plugin through an application command and then raises PluginClick. A right click opens
 * a native context menu with a favorite toggle, items from GetExternalMenuItems, and Remove or
 * Rename entries when PluginInfo supports them. Favorite changes and removals reach listeners
 * through UpdateFavoritePlugins and OnRemoveRequested.
 */
using System;
using System.Collections.Generic;

using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;

namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers;

public class PluginIconSmallViewController : TemplateViewController {

	private const string ObjectShortName = "short_name";

	private readonly IPluginInfoBase _pluginInfo;
	private Symbol selectedSymbol;

	/// <summary>
	/// Optional hook that lets the owner append items to each context menu; a null result adds
	/// nothing.
	/// </summary>
	public Func<PluginIconSmallViewController, List<NativeMenuItem>> GetExternalMenuItems;

	public IPluginInfoBase PluginInfo => _pluginInfo;
	private Symbol SelectedSymbol { get => selectedSymbol; set => selectedSymbol = value; }
	public event Action OnRemoveRequested;
	public event EventHandler PluginClick;
	public event Action UpdateFavoritePlugins;

	/// <summary>
	/// The only constructor that sets SelectedSymbol, which is pushed into the opened plugin after
	/// a click.
	/// </summary>
	public PluginIconSmallViewController(IHtmlBindable bindedObject, IPluginInfoBase pluginInfo, string templateName, string parentId, Symbol selectedSymbol) : this(bindedObject, pluginInfo, templateName, parentId) {
		SelectedSymbol = selectedSymbol;
	}

	public PluginIconSmallViewController(IHtmlBindable bindedObject, IPluginInfoBase pluginInfo) : this(bindedObject, pluginInfo, "PluginIconSmall") { }

	protected PluginIconSmallViewController(IHtmlBindable bindedObject, IPluginInfoBase pluginInfo, string templateName, string parentId = null) : base(bindedObject, templateName, parentId) {
		_pluginInfo = pluginInfo;
	}

	public void RaiseUpdateFavoritePlugins() {
		UpdateFavoritePlugins?.Invoke();
	}

	protected override void OnPopulate() {
		base.OnPopulate();
		BindedObject.UpdateHtml(ElementId + "_short_name", HtmlAction.SetInnerHtml, PluginInfo.ShortName);
		// The Templates class is removed before the plugin's own group class is added. After these
		// two calls, the element carries Templates only when the plugin's group is Templates.
		BindedObject.UpdateHtml(ElementId, HtmlAction.RemoveClass, PluginGroup.Templates.ToString());
		BindedObject.UpdateHtml(ElementId, HtmlAction.AddClass, PluginInfo.Group.ToString());
	}

	protected override void SubscribeEvents() {
		base.SubscribeEvents();
		BindedObject.AddEventHandler(ElementId, JavaScriptHandlerEvents.Click, HandlePluginClick, true, "favorite");
		BindedObject.AddEventHandler(ElementId, JavaScriptHandlerEvents.ContextMenu, HandleContextMenu, true, "favorite");
	}

	protected override void UnsubscribeEvents() {
		base.UnsubscribeEvents();
		BindedObject.RemoveEventHandler(ElementId, JavaScriptHandlerEvents.Click, HandlePluginClick);
		BindedObject.RemoveEventHandler(ElementId, JavaScriptHandlerEvents.ContextMenu, HandleContextMenu);
	}

	protected override void UpdateVisibility() {
		BindedObject.UpdateHtml(ElementId, Visible ? HtmlAction.RemoveClass : HtmlAction.AddClass, "HIDDEN");
	}

	public override void Localize() {
		base.Localize();
		BindedObject.UpdateHtml(ElementId, HtmlAction.SetTooltip, PluginInfo.LocalizedTitle);
	}

	private void HandleContextMenu(string _1, object _2) {
		string favoriteMenuItemText = PluginInfo.IsFavorite ? loc._("Remove from favorites") : loc._("Add to favorites");

		// Items appear in a fixed order: the favorite toggle, then external items, then Remove,
		// then Rename.
		NativeContextMenu contextMenu = new NativeContextMenu([]) {
			MenuType = ContextMenuType.Text,
			Items = [
				new NativeMenuItem {
					Text = favoriteMenuItemText,
					Action = HandleToggleFavorite
				}
			]
		};

		if (GetExternalMenuItems?.Invoke(this) is { } externalMenuItems)
			contextMenu.Items.AddRange(externalMenuItems);

		if (PluginInfo is IPluginInfoBaseRemovable) {
			string removeMenuText = loc._("Remove");
			contextMenu.Items.Add(new NativeMenuItem {
				Text = removeMenuText,
				Action = HandleRemovePlugin
			});
		}

		if (PluginInfo is IPluginInfoBaseRenamable) {
			string renameMenuText = loc._("Rename");
			contextMenu.Items.Add(new NativeMenuItem {
				Text = renameMenuText,
				Action = HandleRenamePlugin
			});
		}

		// The menu is shown by opening the "Context menu" plugin with the menu object and its
		// Position as parameters.
		Application.Instance.SendCommand(new ApplicationCommandOpenPlugin {
			Name = "Context menu",
			Parameters = new PluginParameters("Object", contextMenu)
				.Add("Position", contextMenu.Position)
		});
	}

	private void HandleRenamePlugin(NativeMenuItem _) {
		if (PluginInfo is IPluginInfoBaseRenamable renamablePluginInfo)
			renamablePluginInfo.Rename(UpdateFavoritePlugins);
	}

	private void HandleRemovePlugin(NativeMenuItem _) {
		if (PluginInfo is IPluginInfoBaseRemovable removablePluginInfo) {
			// The favorite flag is read before Remove, so the favorites refresh depends on the
			// state the plugin had before removal.
			bool isFavorite = PluginInfo.IsFavorite;
			removablePluginInfo.Remove();

			if (isFavorite)
				RaiseUpdateFavoritePlugins();
			// After the plugin info is removed, the icon itself is removed through the virtual
			// Remove.
			Remove();
		}
	}

	protected virtual void UpateFavoriteStatus() {
		// Flips the flag and notifies listeners; subclasses override this to refresh their own
		// markup afterwards.
		PluginInfo.IsFavorite = !PluginInfo.IsFavorite;
		RaiseUpdateFavoritePlugins();
	}

	private void HandleToggleFavorite(NativeMenuItem _) {
		UpateFavoriteStatus();
	}

	private void HandlePluginClick(string elementId, object args) {
		// UpdateCurrentSymbol is passed as the callback that receives the opened plugin.
		Application.Instance.SendCommand(new ApplicationCommandOpenPlugin {
			Name = PluginInfo.Name,
			Parameters = new PluginParameters("Object", args)
				.Add("PluginInfo", PluginInfo),
			CommandCallback = UpdateCurrentSymbol
		});
		// PluginClick is raised with the element id as sender.
		PluginClick?.Invoke(elementId, EventArgs.Empty);
	}

	private void UpdateCurrentSymbol(IPlugin plugin) {
		// Nothing happens when no symbol is selected or when the plugin does not implement
		// ICurrentSymbol.
		if (SelectedSymbol != null && plugin is ICurrentSymbol currentSymbol)
			currentSymbol.CurrentSymbol = SelectedSymbol;
	}

	public virtual void Remove() {
		BindedObject.UpdateHtml(ElementId, HtmlAction.RemoveElement, string.Empty);
		OnRemoveRequested?.Invoke();
	}
}
