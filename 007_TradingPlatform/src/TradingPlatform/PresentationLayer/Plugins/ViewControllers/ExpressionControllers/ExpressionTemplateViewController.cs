/*
 * A template view controller for one expression row, bound to an ExpressionBuilder. It subscribes
 * to the builder's NeedRepopulate and reruns OnPopulate, so operand changes redraw the row. After
 * each populate it adds extra classes to the setting controllers, matched by setting name. Before
 * the base class populates settings, the config's ExpressionSettingsHandler is given the list.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using ﾠ;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.Expressions;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers.ContainerViewControllers;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers.ExpressionControllers.Builders;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers.ExpressionControllers.Models;

namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers.ExpressionControllers;

public class ExpressionTemplateViewController : CustomExpressionItemTemplateViewController
{
    private const String cParam = "cParam";
    private const String cEquation = "cEquation";
    private readonly ExpressionBuilder expressionBuilder;
    public ExpressionBuilder ExpressionBuilder => expressionBuilder;
    public ExpressionTemplateViewController(IHtmlBindable bindedObject, ExpressionBuilder expressionBuilder, ExpressionContainerViewControllerConfig config, String parentId = null)
        : base(bindedObject, global::g.qf.냼낺(), config, expressionBuilder, parentId)
    {
        this.expressionBuilder = expressionBuilder;
    }

    /// <summary>
    /// After the base populate, walks the cached setting controllers and adds one class to the
    /// controller matching the first name and another class to those matching either of two other
    /// names. Other settings are left unchanged.
    /// </summary>
    protected override void OnPopulate()
    {
        base.OnPopulate();
        foreach (SettingItemViewController viewControllerBase in ControllersCache)
        {
            String settingName = viewControllerBase.SettingItem.Name;
            if (settingName == global::g.qf.난낙())
            {
                viewControllerBase.AddClass(global::g.qf.냄냒());
            }
            else if (settingName == global::g.qf.난넎() || settingName == global::g.qf.난낗())
            {
                viewControllerBase.AddClass(global::g.qf.냄넇());
            }
        }
    }

    protected override void PopulateSettings(IList<SettingItem> settings)
    {
        // Runs before the base call, so the handler sees the list first; a null config or handler
        // skips it.
        Config?.ExpressionSettingsHandler?.Invoke(this, settings);
        base.PopulateSettings(settings);
    }

    protected override void SubscribeEvents()
    {
        base.SubscribeEvents();
        // Hooked here and unhooked in UnsubscribeEvents, so the builder stops calling into this
        // controller once it is unsubscribed.
        ExpressionBuilder.NeedRepopulate += ExpressionBuilder_NeedRepopulate;
    }

    protected override void UnsubscribeEvents()
    {
        base.UnsubscribeEvents();
        ExpressionBuilder.NeedRepopulate -= ExpressionBuilder_NeedRepopulate;
    }

    /// <summary>
    /// Repopulates the whole row on every builder change.
    /// </summary>
    private void ExpressionBuilder_NeedRepopulate(object sender, EventArgs e)
    {
        OnPopulate();
    }
}
