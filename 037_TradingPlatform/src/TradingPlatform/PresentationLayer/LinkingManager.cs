/*
 * Keeps shared link values per colour, where each colour owns a LinkDataStorage built over one
 * common set of scopes. Panels implementing ILinkable read and write these values by colour and
 * scope. Initialize must run first: it loads the scopes, builds colours from the selected theme,
 * and then listens for new windows. When a linkable plugin appears, changes its linking state or
 * is disposed, its selected scopes are attached to or detached from the matching colour's storage,
 * and installedColors records which colour each panel is attached to.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking.EventArgs;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking.Models.Scopes;

namespace TradingPlatform.PresentationLayer;

public class LinkingManager : ILinkingManager, ICustomizable, IDisposable
{
	/// <summary>
	/// Keyed by colour Id, with the same keys as linkingColors; SetColors rebuilds both maps
	/// together.
	/// </summary>
	private IDictionary<string, Linking.LinkDataStorage> dataCollectors;
	private IDictionary<string, LinkingColor> linkingColors;
	private HashSet<LinkingScope> linkingScopes;
	/// <summary>
	/// Keyed by the plugin instance, which is also the event sender; the value becomes null after a
	/// panel is unlinked.
	/// </summary>
	private readonly Dictionary<object, LinkingColor> installedColors = new();

	public LinkingScope[] AllScopes => linkingScopes.ToArray();
	public LinkingColor[] AllColors => linkingColors.Values.ToArray();

	public event EventHandler<LinkingParametersEventArgs> StateChanged;
	public event EventHandler<LinkingEventArgs> ColorUpdated;
	public event EventHandler<LinkingEventArgs> ColorRemoved;

	public void Initialize()
	{
		// Scopes must be loaded before SetColors, because CreateDataCollector builds every storage
		// from linkingScopes.
		linkingScopes = new HashSet<LinkingScope>(LoadScopes());
		var colors = new[]
		{
			new LinkingColor("Blue", TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.Link1Color),
			new LinkingColor("Brown", TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.Link4Color),
			new LinkingColor("Green", TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.Link3Color),
			new LinkingColor("Red", TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.Link2Color),
			new LinkingColor("Yellow", TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.Link5Color)
		};

		SetColors(colors);
		Application.Instance.WindowsManager.WindowCreated += OnPluginCreated;
	}

	public bool TryGetLinkingState(LinkingColor color, LinkingScope scope, out object value)
	{
		if (color == null)
		{
			throw new ArgumentNullException("color");
		}

		value = null;

		// Returns false for an unknown colour, for a scope the storage does not hold, or for a
		// stored null, so a null value counts as unset.
		return dataCollectors.TryGetValue(color.Id, out var dataCollector) && dataCollector.TryGet(scope, out value) && value != null;
	}

	public void UpdateLinkingState(LinkingColor color, LinkingScope scope, object argument)
	{
		if (color == null)
		{
			throw new ArgumentNullException("color");
		}

		// The indexer throws for a colour not registered here. The value is stored even when
		// nobody listens to StateChanged; only the event is skipped.
		dataCollectors[color.Id].Set(scope, argument);
		var handler = StateChanged;
		if (handler == null)
		{
			return;
		}

		var eventArgs = new LinkingParametersEventArgs() { LinkingColor = color, LinkingScope = scope, Argument = argument };
		handler.InvokeSafely(this, eventArgs);
	}

	public void AddLinkingColor(string name, Color color)
	{
		// A null id means any existing colour with this name is a conflict.
		ValidateColorName(null, name);
		var linkingColor = new LinkingColor(name, color);
		linkingColors.Add(linkingColor.Id, linkingColor);
		dataCollectors.Add(linkingColor.Id, new Linking.LinkDataStorage(linkingScopes));
	}

	public void RemoveLinkingColor(string colorId)
	{
		if (string.IsNullOrEmpty(colorId))
		{
			throw new ArgumentNullException("colorId");
		}

		if (!linkingColors.TryGetValue(colorId, out var linkingColor))
		{
			return;
		}

		linkingColors.Remove(colorId);
		dataCollectors.Remove(colorId);
		OnColorRemoved(linkingColor);
	}

	public void UpdateLinkingColor(string colorId, string name, Color color)
	{
		if (string.IsNullOrEmpty(colorId))
		{
			throw new ArgumentNullException("colorId");
		}

		// Validation runs before the lookup, so a clashing name throws even when colorId is
		// unknown.
		ValidateColorName(colorId, name);

		if (!linkingColors.TryGetValue(colorId, out var linkingColor))
		{
			return;
		}

		linkingColor.Name = name;
		linkingColor.Color = color;
		OnColorUpdated(linkingColor);
	}

	public void Dispose()
	{
		Application.Instance.WindowsManager.WindowCreated -= OnPluginCreated;
	}

	private void OnPluginCreated(object sender, WindowsManagerEventArgs args)
	{
		if (!(args.Plugin is ILinkable linkable))
		{
			return;
		}

		linkable.LinkingStateChanged += OnLinkingStateChanged;
		args.Plugin.BeforeDispose += OnPluginBeforeDispose;
		if (linkable.LinkingState.SelectedColor == null)
		{
			return;
		}

		// Recorded so that later state changes and disposal know which storage holds this panel's
		// scopes.
		installedColors[linkable] = linkable.LinkingState.SelectedColor;
		InstallScopes(linkable.LinkingState.SelectedColor, linkable.LinkingState.SelectedScopes);
	}

	private void OnLinkingStateChanged(object sender, LinkingEntityEventArgs args)
	{
		// When a panel switches colour, its scopes are released on the colour they were installed
		// on and taken on the new one; a null new colour means the panel was unlinked. The scope
		// and refresh events carry no previous colour, so the installed one is tracked here.
		installedColors.TryGetValue(sender, out var installedColor);
		// For example, a panel moving from Blue to Red detaches the selected scopes from Blue,
		// attaches them to Red and records Red. A null new colour only detaches.
		if (installedColor != args.LinkingColor)
		{
			if (installedColor != null)
			{
				UninstallScopes(installedColor, args.SelectedScopes);
			}

			if (args.LinkingColor != null)
			{
				InstallScopes(args.LinkingColor, args.SelectedScopes);
			}

			installedColors[sender] = args.LinkingColor;
		}

		// For example, with previous scopes {Symbol, Account} and selected scopes {Symbol,
		// OrderParameters}, Account is detached, OrderParameters is attached and Symbol is left
		// alone.
		if (args.LinkingColor != null && args.PreviousSelectedScopes != null)
		{
			var scopesToUninstall = args.PreviousSelectedScopes.Except(args.SelectedScopes).ToArray();
			var scopesToInstall = args.SelectedScopes.Except(args.PreviousSelectedScopes).ToArray();
			if (scopesToUninstall.Any())
			{
				UninstallScopes(args.LinkingColor, scopesToUninstall);
			}

			if (scopesToInstall.Any())
			{
				InstallScopes(args.LinkingColor, scopesToInstall);
			}
		}
	}

	private void OnPluginBeforeDispose(Plugin plugin)
	{
		if (!(plugin is ILinkable linkable))
		{
			return;
		}

		linkable.LinkingStateChanged -= OnLinkingStateChanged;
		// Only panels that have a recorded, non-null colour have anything to detach.
		if (installedColors.Remove(linkable, out var installedColor) && installedColor != null)
		{
			UninstallScopes(installedColor, linkable.LinkingState.SelectedScopes);
		}
	}

	public IList<SettingItem> Settings
	{
		get
		{
			// Each colour's own settings are nested under its Id inside a single "Colors" group,
			// which is the shape the setter reads back.
			return new List<SettingItem> { new SettingItemGroup("Colors", AllColors.Select((LinkingColor color) => (SettingItem)new SettingItemGroup(color.Id, color.Settings, 0)).ToList(), 0) };
		}
		set
		{
			// Without a "Colors" entry the current colours stay as they are, and entries whose
			// value is not a settings list are skipped.
			if (value.TryGetValue("Colors", out IList<SettingItem> colorListItem))
			{
				var colors = new List<LinkingColor>();
				foreach (var colorItem in colorListItem)
				{
					if (colorItem.Value is not IList<SettingItem> colorSettings)
					{
						continue;
					}

					colors.Add(new LinkingColor(colorSettings));
				}

				// This replaces both maps, so every stored link value and attached template from
				// before is discarded.
				SetColors(colors);
			}
		}
	}

	private void SetColors(IEnumerable<LinkingColor> colors)
	{
		// ToDictionary throws on a duplicate Id. The sequence is enumerated twice, once for each
		// map.
		linkingColors = colors.ToDictionary((LinkingColor color) => color.Id, (LinkingColor color) => color);
		dataCollectors = colors.ToDictionary((LinkingColor color) => color.Id, CreateDataCollector);
	}

	private void InstallScopes(LinkingColor color, LinkingScope[] scopes)
	{
		// A colour without storage, such as one already removed, is silently ignored.
		if (!dataCollectors.TryGetValue(color.Id, out var dataCollector))
		{
			return;
		}

		foreach (var scope in scopes)
		{
			dataCollector.AttachTemplate(scope);
		}
	}

	private void UninstallScopes(LinkingColor color, LinkingScope[] scopes)
	{
		if (!dataCollectors.TryGetValue(color.Id, out var dataCollector))
		{
			return;
		}

		foreach (var scope in scopes)
		{
			dataCollector.DetachTemplate(scope);
		}
	}

	private void ValidateColorName(string colorId, string colorName)
	{
		var name = colorName;
		if (string.IsNullOrEmpty(name))
		{
			throw new ArgumentNullException("name");
		}

		// Names are compared with ==, which is ordinal and case-sensitive, so "blue" would not
		// clash with "Blue".
		var linkingColor = AllColors.FirstOrDefault((LinkingColor color) => color.Name == name);
		if (linkingColor == null)
		{
			return;
		}

		// Renaming a colour to its own current name passes.
		if (!string.IsNullOrEmpty(colorId) && linkingColor.Id == colorId)
		{
			return;
		}

		throw new InvalidOperationException("Color with name " + name + " already exists.");
	}

	private void OnColorUpdated(LinkingColor color)
	{
		var handler = ColorUpdated;
		if (handler != null)
		{
			LinkingEventArgs args = new() { LinkingColor = color };
			handler.InvokeSafely(this, args);
		}
	}

	private void OnColorRemoved(LinkingColor color)
	{
		var handler = ColorRemoved;
		if (handler != null)
		{
			var args = new LinkingEventArgs() { LinkingColor = color };
			handler.InvokeSafely(this, args);
		}
	}

	private static IEnumerable<LinkingScope> LoadScopes()
	{
		// The three built-in scopes are always present, and the set drops any duplicates found
		// among the loaded types.
		var value = new HashSet<LinkingScope>
		{
			new SymbolLinkingScope(),
			new AccountLinkingScope(),
			new OrderParametersLinkingScope()
		};
		try
		{
			// Scope types are scanned from assemblies matching three file patterns under the base
			// directory. If a scan throws, the outer catch logs it, and only the built-ins plus
			// anything already added are returned.
			var list = AssemblyLoader.LoadTypes("TradingPlatform.PresentationLayer.Plugins.dll", typeof(LinkingScope), "*LinkingScope.dll", SearchOption.AllDirectories, false, false);
			list.AddRange(AssemblyLoader.LoadTypes("TradingPlatform.PresentationLayer.Plugins.dll", typeof(LinkingScope), "*PresentationLayer.dll", SearchOption.AllDirectories, false, false));
			list.AddRange(AssemblyLoader.LoadTypes("TradingPlatform.PresentationLayer.Plugins.dll", typeof(LinkingScope), "*PluginsLayer.dll", SearchOption.AllDirectories, false, false));
			foreach (var type in list)
			{
				try
				{
					// A type that cannot be constructed without arguments throws here; the error
					// is logged and that type is skipped.
					if (!(Activator.CreateInstance((Type)type) is LinkingScope item))
					{
						continue;
					}

					value.Add(item);
				}
				catch (Exception ex)
				{
					Core.Instance.Loggers.Log(ex);
				}
			}
		}
		catch (Exception ex2)
		{
			Core.Instance.Loggers.Log(ex2);
		}

		return value.ToArray();
	}

	private Linking.LinkDataStorage CreateDataCollector(LinkingColor color)
	{
		// Every colour's storage shares the same scope set, so a scope loaded here is available
		// under every colour.
		return new Linking.LinkDataStorage(linkingScopes);
	}
}
