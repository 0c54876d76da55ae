/*
 * Settings for an expression container view whose four properties are init-only, so they can be
 * set in an object initializer and not changed afterwards.
 */
using System;

namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers.ExpressionControllers.Models;

public class ExpressionContainerViewControllerConfig
{
    private readonly Func<String, String> settingsParentIdFactory;
    private readonly ExpressionSettingsHandler expressionSettingsHandler;
    private readonly String firstExpressionClass;
    private readonly Boolean removeLastBracketController;
    public Func<String, String> SettingsParentIdFactory
    {
        get
        {
            return settingsParentIdFactory;
        }
        init
        {
            settingsParentIdFactory = value;
        }
    }
    /// <summary>
    /// Read by ExpressionTemplateViewController.PopulateSettings; a null value means no handler
    /// runs.
    /// </summary>
    public ExpressionSettingsHandler ExpressionSettingsHandler
    {
        get
        {
            return expressionSettingsHandler;
        }
        init
        {
            expressionSettingsHandler = value;
        }
    }
    public String FirstExpressionClass
    {
        get
        {
            return firstExpressionClass;
        }
        init
        {
            firstExpressionClass = value;
        }
    }
    public Boolean RemoveLastBracketController
    {
        get
        {
            return removeLastBracketController;
        }
        init
        {
            removeLastBracketController = value;
        }
    }
    /// <summary>
    /// Init setters run after this constructor, so an initializer can still replace these defaults.
    /// RemoveLastBracketController starts false, and SettingsParentIdFactory and
    /// ExpressionSettingsHandler stay null unless given.
    /// </summary>
    public ExpressionContainerViewControllerConfig()
    {
        FirstExpressionClass = global::g.qf.냎낤();
        RemoveLastBracketController = false;
    }
}
