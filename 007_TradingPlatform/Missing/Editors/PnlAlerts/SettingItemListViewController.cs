using System;

namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers;

/// <summary>
/// The base of a setting editor that holds a list of rows (absent from the repository; written from its users
/// SettingItemAlertsControlPnlViewController and src/_'s SettingItemTimeInTradeViewController): an add button (OnAddButtonClick, where the editor adds a row) above the
/// rows' container; isReorderEnabled says whether rows may be dragged into another order (the container is marked so).
/// </summary>
internal abstract class SettingItemListViewController : SettingItemViewController
{
    protected readonly ButtonViewController addButton;

    protected bool isReorderEnabled = true;

    protected SettingItemListViewController(IHtmlBindable bindedObject, SettingItem settingItem, string templateName, string parentId = null)
        : base(bindedObject, settingItem, templateName, parentId)
    {
        addButton = new ButtonViewController(bindedObject, ElementId + "_add");
    }

    protected override void OnInitialize()
    {
        base.OnInitialize();
        addButton.Initialize();
    }

    protected override void OnPopulate()
    {
        base.OnPopulate();
        addButton.Populate();
        BindedObject.UpdateHtml(ElementId, isReorderEnabled ? HtmlAction.AddClass : HtmlAction.RemoveClass, "reorderable");
    }

    protected override void SubscribeEvents()
    {
        base.SubscribeEvents();
        addButton.Click += OnAddButtonClick;
    }

    protected override void UnsubscribeEvents()
    {
        base.UnsubscribeEvents();
        addButton.Click -= OnAddButtonClick;
    }

    public override void Dispose()
    {
        base.Dispose();
        addButton.Dispose();
    }

    /// <summary>The add button: the editor adds a row.</summary>
    protected virtual void OnAddButtonClick(object sender, EventArgs e) => 낭(sender, e);

    /// <summary>The add button under the other generation's name (the time-in-trade editor overrides this one).</summary>
    protected virtual void 낭(object sender, EventArgs e)
    {
    }

    /// <summary>isReorderEnabled under the other generation's name.</summary>
    protected bool 낒낢넑
    {
        get => isReorderEnabled;
        set => isReorderEnabled = value;
    }
}
