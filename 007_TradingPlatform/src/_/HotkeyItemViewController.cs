/*
 * Renders one hotkey row: the hotkey's name in the label and, inside the "_parent" element, either
 * a placeholder or one child controller per held modifier followed by one for the key. Clicks on
 * the row raise Clicked, and clicks on its "_save" element raise SaveClicked; both pass this
 * controller. IsActive and OnPopulate both switch the "_parent" element between enabled and
 * disabled.
 */
using System;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Hotkeys;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace 넎;

partial class HotkeyItemViewController : TemplateViewController
{
  public HotkeyInformation HotkeyInformation { get; private set; }

  /// <summary>
  /// Container id; IsActive and OnPopulate build the same string inline.
  /// </summary>
  private string ParentId => ElementId + "_parent";

  public bool IsActive
  {
    get => isActive;
    set
    {
      // Only a real change touches the HTML.
      if (isActive == value) return;

      isActive = value;
      BindedObject.UpdateHtml(ElementId + "_parent", value ? HtmlAction.Enable : HtmlAction.Disable, "this.value='Apply Hotkey'");
    }
  }

  public event Action<HotkeyItemViewController> Clicked
  {
    add => clicked += value;
    remove => clicked -= value;
  }

  public event Action<HotkeyItemViewController> SaveClicked
  {
    add => saveClicked += value;
    remove => saveClicked -= value;
  }
  private readonly List<ModifierTemplateViewController> modifierControllers;
  private KeyTemplateViewController keyController;
  private bool isActive;
  private readonly EmptyTemplateViewController emptyKeyController;
  private Action<HotkeyItemViewController> clicked;
  private Action<HotkeyItemViewController> saveClicked;

  public HotkeyItemViewController(IHtmlBindable bindable, HotkeyInformation hotkeyInformation, string layoutResourceKey = "hotkey_item", string customLayoutItemKey = null)
      : base(bindable, layoutResourceKey, customLayoutItemKey)
  {
    HotkeyInformation = hotkeyInformation;
    modifierControllers = [];
    emptyKeyController = new EmptyTemplateViewController(bindable, 넎.Resources.넌넞넘넏, ParentId);
  }

  protected override void OnInitialize()
  {
    base.OnInitialize();

    foreach (var item in modifierControllers)
    {
      item.Initialize();
    }

    // keyController exists only after a populate with a key or modifiers, hence the null check.
    // Children built in OnPopulate are initialized there.
    keyController?.Initialize();
    emptyKeyController?.Initialize();
  }

  protected override void OnPopulate()
  {
    base.OnPopulate();

    // Clearing the container and the modifier list first keeps repeated populates from stacking
    // duplicate child elements.
    BindedObject.UpdateHtml(ParentId, HtmlAction.SetInnerHtml, string.Empty);
    modifierControllers.Clear();

    BindedObject.UpdateHtml(LabelId, HtmlAction.SetInnerHtml, HotkeyInformation.Name);

    // Enabled only when a key is set; modifiers alone leave it disabled.
    BindedObject.UpdateHtml(ElementId + "_parent", HotkeyInformation.Key != default ? HtmlAction.Enable : HtmlAction.Disable, 넎.Resources.ApplyNewHotkey);

    // The placeholder is used only when both Key and Modifiers are default. Modifiers without a
    // key take the else branch and get a key controller for the default key.
    if (HotkeyInformation.Key == default && HotkeyInformation.Modifiers == default)
    {
      emptyKeyController.Initialize();
      emptyKeyController.Populate();
    }
    else
    {
      // The fixed Control, Shift, Alt checks set the display order: Control|Alt with a key gives
      // Control, then Alt, then the key.
      if (HotkeyInformation.Modifiers.HasFlag(NativeModifierKeys.Control))
      {
        modifierControllers.Add(new ModifierTemplateViewController(BindedObject, NativeModifierKeys.Control, 넎.Resources.넡낱넵, ParentId));
      }

      if (HotkeyInformation.Modifiers.HasFlag(NativeModifierKeys.Shift))
      {
        modifierControllers.Add(new ModifierTemplateViewController(BindedObject, NativeModifierKeys.Shift, 넎.Resources.넡낱넵, ParentId));
      }

      if (HotkeyInformation.Modifiers.HasFlag(NativeModifierKeys.Alt))
      {
        modifierControllers.Add(new ModifierTemplateViewController(BindedObject, NativeModifierKeys.Alt, 넎.Resources.넡낱넵, ParentId));
      }

      keyController = new KeyTemplateViewController(BindedObject, HotkeyInformation.Key, 넎.Resources.넏넠넘넞넏, ParentId);

      foreach (var item in modifierControllers)
      {
        item.Initialize();
        item.Populate();
      }

      keyController.Initialize();
      keyController.Populate();
    }
  }

  protected override void SubscribeEvents()
  {
    base.SubscribeEvents();

    BindedObject.AddEventHandler(ElementId + "_save", 넎.Resources.넍넛, OnSaveClick, true, 넎.Resources.낰냮());
    SubscribeClick(ElementId);
  }

  /// <summary>
  /// Virtual so a subclass can attach the click to another element; UnsubscribeClick must detach
  /// from the same id.
  /// </summary>
  protected virtual void SubscribeClick(string controlId)
  {
    BindedObject.AddEventHandler(controlId, 넎.Resources.넍넛, OnElementClick, true, 넎.Resources.낰냮());
  }

  protected override void UnsubscribeEvents()
  {
    base.UnsubscribeEvents();

    BindedObject.RemoveEventHandler(ElementId + "_save", 넎.Resources.넍넛, OnSaveClick);
    UnsubscribeClick(ElementId);
  }

  protected virtual void UnsubscribeClick(string controlId)
  {
    BindedObject.RemoveEventHandler(controlId, 넎.Resources.넍넛, OnElementClick);
  }

  void OnSaveClick(string source, object args)
  {
    saveClicked?.Invoke(this);
  }

  void OnElementClick(string source, object args)
  {
    clicked?.Invoke(this);
  }
}
