/*
 * Four hotkey editor rows, each letting the user pick what a custom hotkey does and writing that
 * choice back into its hotkey information object. The plugin and drawing-tool rows build a grouped
 * native context menu under their label when it is clicked, and take the selection from the chosen
 * item's Tag. The template row uses a drop-down keyed by plugin name. The order row sends an
 * open-plugin command with the current order model and receives edits through a callback. Each
 * stored change is followed by a call to the inherited 낰().
 */
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Hotkeys.Custom.Collection;
using TradingPlatform.PresentationLayer.Plugins.OrderEntry;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using 넎;

namespace 냤;

class OpenPluginHotkeyItemViewController : CustomHotkeyViewController
{
  private readonly string labelId;
  private readonly OpenPluginCustomHotkeyInformation hotkeyInfo;
  /// <summary>
  /// Plugins grouped for the menu: group, then plugin Name, then the plugin. A later plugin with
  /// the same group and Name replaces the earlier one.
  /// </summary>
  private readonly IDictionary<PluginGroup, IDictionary<string, IPluginInfoBase>> pluginsByGroup;
  private IPluginInfoBase selectedPlugin;

  internal IPluginInfoBase SelectedPlugin
  {
    get => selectedPlugin;
    private set
    {
      // The label is rewritten before the equality check, so assigning the current value still
      // refreshes it. This is how OnPopulate shows the stored plugin's ShortName, or an empty
      // string when there is none.
      BindedObject.UpdateHtml(labelId, HtmlAction.SetInnerHtml, value?.ShortName ?? string.Empty);
      // An unchanged selection stops here, so neither hotkeyInfo nor 낰() is touched.
      if (selectedPlugin == value) return;

      selectedPlugin = value;
      hotkeyInfo.SelectedPlugin = value;
      낰();
    }
  }

  public OpenPluginHotkeyItemViewController(IHtmlBindable bindable, OpenPluginCustomHotkeyInformation hotkeyInformation, string layoutResourceKey = null)
      : base(bindable, hotkeyInformation, 넎.Resources.낀넌넃, layoutResourceKey)
  {
    hotkeyInfo = hotkeyInformation;
    pluginsByGroup = new Dictionary<PluginGroup, IDictionary<string, IPluginInfoBase>>();
    labelId = ElementId + "_label";
  }

  protected override void OnInitialize()
  {
    base.OnInitialize();
    BindedObject.UpdateHtml(ElementId, HtmlAction.AddClass, "hotkeyitem-button");
  }

  protected override void OnPopulate()
  {
    base.OnPopulate();

    var availablePlugins = hotkeyInfo.GetAvailablePlugins();

    // A null or empty list leaves the groups as they are; the stored selection is still restored
    // below.
    if (availablePlugins is { Count: > 0 })
    {
      foreach (IPluginInfoBase item in availablePlugins)
      {
        if (!pluginsByGroup.TryGetValue(item.Group, out IDictionary<string, IPluginInfoBase> plugins))
        {
          pluginsByGroup[item.Group] = plugins = new Dictionary<string, IPluginInfoBase>();
        }

        plugins[item.Name] = item;
      }
    }

    // Runs after grouping and goes through the setter so the label shows the stored selection.
    SelectedPlugin = hotkeyInfo.SelectedPlugin;
  }

  protected override void SubscribeEvents()
  {
    base.SubscribeEvents();

    BindedObject.AddEventHandler(labelId, "onclick", OnLabelClick, true, 넎.Resources.낰냮());
  }

  protected override void UnsubscribeEvents()
  {
    base.UnsubscribeEvents();
    BindedObject.RemoveEventHandler(labelId, "onclick", OnLabelClick);
  }

  private void OnLabelClick(string source, object args)
  {
    // Blocks on the query for the label's on-screen rectangle. Any result that is not a Rectangle
    // ends the click without a menu.
    object result = BindedObject.GetHtmlValue(labelId, HtmlGetValueAction.GetElementScreenRectangle).Result;

    Rectangle location;
    if (result is Rectangle rectangle)
    {
      location = rectangle;
    }
    else
    {
      return;
    }

    // The menu is anchored 5 pixels left of the label's left edge, at its bottom; a label at X 200
    // with bottom 40 opens it at (195, 40).
    var menu = new NativeContextMenu([])
    {
      Items = [],
      Position = new Point(location.Location.X - 5, location.Bottom),
    };

    // One submenu per group, titled by the group's description, with one item per plugin whose Tag
    // carries the plugin for OnMenuItemClick.
    foreach (var pluginGroup in pluginsByGroup)
    {
      var subItems = new List<NativeMenuItem>();

      foreach (var plugin in pluginGroup.Value)
      {
        subItems.Add(new NativeMenuItem { Action = OnMenuItemClick, Text = plugin.Value.LocalizedTitle, Tag = plugin.Value });
      }

      if (subItems.Count > 0)
      {
        menu.Items.Add(new NativeMenuItem { Items = subItems, Text = pluginGroup.Key.GetDescription() });
      }
    }

    // The menu is not shown here: it and its position go as parameters of an open-plugin command
    // sent to the application.
    Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
    {
      Name = 넎.Resources.언넎넏넚넏넎,
      Parameters = new PluginParameters(
          g.qf.낽(), menu
      ).Add(
          g.qf.낡(), menu.Position
      ),
    });
  }

  private void OnMenuItemClick(NativeMenuItem sender)
  {
    // A Tag that is not a plugin becomes null and clears the selection.
    SelectedPlugin = sender.Tag as IPluginInfoBase;
  }
}

class ApplyDrawingToolHotkeyItemViewController : CustomHotkeyViewController
{
  private readonly ApplyDrawingToolCustomHotkeyInformation hotkeyInfo;
  private readonly string labelId;

  /// <summary>
  /// The selection lives only in hotkeyInfo.SelectedTool, with no local copy; null means no tool
  /// and shows an empty label.
  /// </summary>
  public DrawingType? SelectedDrawingTool
  {
    get => hotkeyInfo.SelectedTool;
    set
    {
      // The label is updated before the equality check, so the reassignment in OnPopulate
      // refreshes the text even though the value is unchanged.
      BindedObject.UpdateHtml(labelId, HtmlAction.SetInnerHtml, value?.GetDescription() ?? string.Empty);
      if (hotkeyInfo?.SelectedTool == value) return;

      hotkeyInfo.SelectedTool = value;
      낰();
    }
  }

  public ApplyDrawingToolHotkeyItemViewController(IHtmlBindable bindable, ApplyDrawingToolCustomHotkeyInformation hotkeyInformation, string layoutResourceKey = null)
      : base(bindable, hotkeyInformation, 넎.Resources.낀넌넃, layoutResourceKey)
  {
    hotkeyInfo = hotkeyInformation;
    labelId = ElementId + "_label";
  }

  protected override void OnInitialize()
  {
    base.OnInitialize();
    BindedObject.UpdateHtml(ElementId, HtmlAction.AddClass, "hotkeyitem-button");
  }

  protected override void OnPopulate()
  {
    base.OnPopulate();

    SelectedDrawingTool = hotkeyInfo.SelectedTool;
  }

  protected override void SubscribeEvents()
  {
    base.SubscribeEvents();

    BindedObject.AddEventHandler(labelId, "onclick", OnLabelClick, true, 넎.Resources.낰냮());
  }

  protected override void UnsubscribeEvents()
  {
    base.UnsubscribeEvents();
    BindedObject.RemoveEventHandler(labelId, "onclick", OnLabelClick);
  }

  private void OnLabelClick(string controlId, object args)
  {
    object result = BindedObject.GetHtmlValue(labelId, HtmlGetValueAction.GetElementScreenRectangle).Result;

    Rectangle location;
    if (result is Rectangle rectangle)
    {
      location = rectangle;
    }
    else
    {
      return;
    }

    var menu = new NativeContextMenu([])
    {
      Items = [],
      Position = new Point(location.Location.X - 5, location.Bottom),
    };

    // Groups are read from hotkeyInfo each time the menu opens, and each string key is used
    // directly as the submenu title. Empty groups get no submenu.
    foreach (var toolGroup in hotkeyInfo.GetAvailableTools())
    {
      var subItems = new List<NativeMenuItem>();

      foreach (var tool in toolGroup.Value)
      {
        subItems.Add(new NativeMenuItem { Action = OnMenuItemClick, Text = tool.GetDescription(), Tag = tool });
      }

      if (subItems.Count > 0)
      {
        menu.Items.Add(new NativeMenuItem { Items = subItems, Text = toolGroup.Key });
      }
    }

    Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
    {
      Name = 넎.Resources.언넎넏넚넏넎,
      Parameters = new PluginParameters(
          g.qf.낽(), menu
      ).Add(
          g.qf.낡(), menu.Position
      ),
    });
  }

  private void OnMenuItemClick(NativeMenuItem sender)
  {
    // Tag holds the boxed DrawingType set when the menu was built.
    SelectedDrawingTool = (DrawingType)sender.Tag;
  }
}

class OpenTemplateHotkeyItemViewController : CustomHotkeyViewController
{
  private readonly OpenTemplateCustomHotkeyInformation hotkeyInfo;
  /// <summary>
  /// Child drop-down bound to this row's id plus "_dropdown"; this row initializes it, subscribes
  /// to it and disposes it.
  /// </summary>
  private readonly DropDownViewController dropDown;

  /// <inheritdoc />
  public OpenTemplateHotkeyItemViewController(IHtmlBindable bindable, OpenTemplateCustomHotkeyInformation hotkeyInformation, string layoutResourceKey = null)
      : base(bindable, hotkeyInformation, 넎.Resources.낀넌넃, layoutResourceKey)
  {
    hotkeyInfo = hotkeyInformation;
    plugins = new Dictionary<string, IPluginInfoBase>();

    dropDown = new DropDownViewController(bindable, ElementId + "_dropdown");
  }

  /// <summary>
  /// Available plugins keyed by Name. Combo items carry the same Name as their value, which is how
  /// a drop-down choice maps back to a plugin.
  /// </summary>
  private readonly IDictionary<string, IPluginInfoBase> plugins;

  protected override void OnInitialize()
  {
    base.OnInitialize();

    dropDown.Initialize();
    BindedObject.UpdateHtml(ElementId, HtmlAction.AddClass, "hotkeyitem-button");
  }

  protected override void OnPopulate()
  {
    base.OnPopulate();

    if (hotkeyInfo is not null)
    {
      // Rebuilt on each populate, so plugins no longer offered drop out.
      plugins.Clear();

      foreach (IPluginInfoBase item in hotkeyInfo.GetAvailablePlugins())
      {
        plugins[item.Name] = item;
      }

      PopulateDropDown();
    }
  }

  protected override void SubscribeEvents()
  {
    base.SubscribeEvents();

    dropDown.ValueChanged += OnDropDownValueChanged;
  }

  protected override void UnsubscribeEvents()
  {
    base.UnsubscribeEvents();

    dropDown.ValueChanged -= OnDropDownValueChanged;
  }

  public override void Dispose()
  {
    base.Dispose();

    dropDown.Dispose();
  }

  private void OnDropDownValueChanged(ViewController source)
  {
    // Only a string value naming a known plugin changes the selection. Otherwise hotkeyInfo keeps
    // its plugin, but 낰() still runs.
    if (dropDown.SelectedItem?.Value as string is { } name
        && plugins.TryGetValue(name, out IPluginInfoBase plugin))
    {
      hotkeyInfo.SelectedPlugin = plugin;
    }

    낰();
  }

  private void PopulateDropDown()
  {
    if (plugins is { Count: > 0 })
    {
      // Each item shows LocalizedTitle and carries Name as its value.
      dropDown.Items = [..plugins.Values.Select(a => new ComboItem(a.LocalizedTitle, a.Name))];

      if (hotkeyInfo.SelectedPlugin is not null)
      {
        // FirstOrDefault yields null when the stored plugin's Name is not among the items.
        dropDown.SelectedItem = dropDown.Items.FirstOrDefault(IsSelectedPlugin);
      }
    }

    // Called even when there are no plugins, in which case Items is not reassigned.
    dropDown.Populate();
  }

  private bool IsSelectedPlugin(ComboItem item)
  {
    return item.Value.Equals(hotkeyInfo.SelectedPlugin.Name);
  }
}

class PlaceOrderHotkeyItemViewController : CustomHotkeyViewController
{
  private readonly PlaceOrderCustomHotkeyInformation hotkeyInfo;

  public PlaceOrderHotkeyItemViewController(IHtmlBindable bindable, PlaceOrderCustomHotkeyInformation hotkeyInformation, string layoutResourceKey = null)
      : base(bindable, hotkeyInformation, 넎.Resources.낀넌넃, layoutResourceKey)
  {
    hotkeyInfo = hotkeyInformation;
  }

  protected override void OnPopulate()
  {
    base.OnPopulate();
    // Always enabled for this row, whereas the script rows set it from HasSettings.
    낒낕낮.Enabled = true;
  }

  protected override void 낿(object sender, System.EventArgs e)
  {
    // Sends an open-plugin command marked with ElementId, passing the current OrderEntryModel and
    // OnOrderEntryModelChanged as parameters.
    Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
    {
      Name = 넎.Resources.낰냣,
      Marker = ElementId,
      Parameters = new PluginParameters()
          .Add(g.qf.낽(), hotkeyInfo.OrderEntryModel)
          .Add(g.qf.낟냮(), new System.Action<OrderEntryModel>(OnOrderEntryModelChanged))
    });
  }

  private void OnOrderEntryModelChanged(OrderEntryModel newModel)
  {
    // Stores a new OrderEntryModel constructed from the received one, not the received instance
    // itself.
    hotkeyInfo.OrderEntryModel = new OrderEntryModel(newModel);
    낰();
  }
}
