/*
 * Edits an advanced alert: an expression container for the conditions and a list of action
 * controllers, one for each ActionWrapper. The constructor builds and populates the condition
 * container and the add button. BindContext binds both of them and binds "items", whose converter
 * disposes every existing action controller and builds new ones. Each action controller offers all
 * CustomActionType values except the forbidden ones. A type change in any controller disposes and
 * rebuilds the whole list. Every disposal goes through DisposeActionController, which unsubscribes
 * ActionTypeChanged before disposing.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using AlertsManagerPanel.Business;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.BusinessLayer.DataBinding.Converters;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.Expressions;
using TradingPlatform.PresentationLayer.Plugins.CustomActions;
using TradingPlatform.PresentationLayer.Plugins.CustomActions.Expressions;
using TradingPlatform.PresentationLayer.Plugins.CustomActions.Expressions.Misc;
using TradingPlatform.PresentationLayer.Plugins.CustomActions.Expressions.Operands;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers.CustomActions;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers.ExpressionControllers;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers.ExpressionControllers.Models;

namespace AlertsManagerPanel.Views
{
    public class AdvancedAlertMonitorView : AlertMonitorView
    {
        private readonly IHtmlBindable browser;
        private readonly ExpressionContainerViewController containerViewController;
        private readonly ButtonViewController addActionButton;
        
        /// <summary>
        /// Seven action types that no action controller offers; the list is shared by all
        /// instances.
        /// </summary>
        private static readonly CustomActionType[] forbiddenActions =
        {
            CustomActionType.AddAlert,
            CustomActionType.AlertRepeat,
            CustomActionType.RemoveHandler,
            CustomActionType.ModifyHandler,
            CustomActionType.AddHandler,
            CustomActionType.DeactivateAlert,
            CustomActionType.DisableHandler
        };

        /// <summary>
        /// Holds the live action controllers. The same list object is cleared and refilled on a
        /// type change, and the converter returns it when the source collection is null.
        /// </summary>
        [Bindable("items")]
        private IList<CustomActionTemplateViewController> ActionsViewControllers { get; set; }

        public AdvancedAlertMonitorView(IHtmlBindable browser) : base(browser)
        {
            this.browser = browser;

            // Conditions can use the symbol, the account and custom double, integer, string and
            // date-time values as operands.
            var containerContext = new ExpressionContainerViewControllerContext
            {
                Factory = AlertMonitorExpressionModelFactory.Instance,
                AvailableOperands = new IExpressionOperand[]
                {
                    new SymbolOperand(),
                    new AccountOperand(),
                    new CustomDoubleOperand(),
                    new CustomIntegerOperand(),
                    new CustomStringOperand(),
                    new CustomDateTimeOperand()
                }
            };
            // Assigned after the initializer because the lambda captures containerContext itself,
            // which cannot be used inside its own initializer.
            containerContext.ExpressionBuilderFactory = e => new AlertMonitorExpressionBuilder(e, containerContext);

            var containerConfig = new ExpressionContainerViewControllerConfig
            {
                SettingsParentIdFactory = elementId => elementId,
                FirstExpressionClass = "or",
                RemoveLastBracketController = true,
                ExpressionSettingsHandler = (controller, settings) =>
                {
                    // Puts a label first in each expression's settings: the first expression shows
                    // "IF" and later ones "AND", so three conditions read IF, AND, AND.
                    settings.Insert(0, new SettingItemLabel("label", ((CustomExpressionItemTemplateViewController)controller).IsFirst ? "IF" : "AND", 0));
                }
            };

            // The condition container is bound to the "conditions" element and is initialized and
            // populated here, before BindContext runs.
            this.containerViewController = new ExpressionContainerViewController(browser, containerContext, containerConfig, "conditions");
            this.containerViewController.Initialize();
            this.containerViewController.Populate();
            
            this.addActionButton = new ButtonViewController(this.browser, "add");
            this.addActionButton.Initialize();
            this.addActionButton.Populate();
            
            this.ActionsViewControllers = new List<CustomActionTemplateViewController>();
        }

        protected override void BindContext()
        {
            base.BindContext();
            
            this.Bind(this.containerViewController, "container");
            // Binds the button to the context's addCommand and applies the value at once.
            _ = this.Bind(this.addActionButton, "command", "addCommand").ApplyValue();

            _ = this.Bind("items")
                    .WithConvertor(new ValueConverter<ObservableCollection<ActionWrapper>>(actions =>
                                                                                                                                     {
                                                                                                                                         // Old controllers are unsubscribed and disposed
                                                                                                                                         // first, so stale controllers can no longer trigger
                                                                                                                                         // a rebuild.
                                                                                                                                         foreach (var controller in this.ActionsViewControllers)
                                                                                                                                             DisposeActionController(controller);
                                                                                                                                         
                                                                                                                                         this.ActionsViewControllers.Clear();
                                                                                                                                         // Items that are not ActionWrapper come back as null
                                                                                                                                         // entries, because CreateActionViewController
                                                                                                                                         // returns null for them.
                                                                                                                                         var result = actions?.Select(this.CreateActionViewController).ToList();
                                                                                                                                         // When the collection is null, the just-cleared list
                                                                                                                                         // is returned, so no actions are shown.
                                                                                                                                         return result ?? this.ActionsViewControllers;
                                                                                                                                     }))
                    .WithItemsFactory(this.CreateActionViewController)
                    .WithRemoveItemCallback(i =>
                                            {
                                                // Removed items that are not action controllers are
                                                // ignored.
                                                if (i is not CustomActionTemplateViewController controller)
                                                    return;

                                                this.DisposeActionController(controller);
                                            });
        }

        public override void Localize()
        {
            base.Localize();
            this.addActionButton.Text = loc._("add \"Action\"");
        }

        public override void Dispose()
        {
            base.Dispose();
            this.addActionButton.Dispose();
            
            // Each action controller is unsubscribed and disposed after the base view.
            foreach (var controller in this.ActionsViewControllers)
                this.DisposeActionController(controller);
        }

        private void ControllerOnActionTypeChanged(CustomActionTemplateViewController changedController)
        {
            // Copies the settings the changed controller holds into the wrapper in its Tag, which
            // is the wrapper used for the rebuild below.
            if (changedController.Tag is ActionWrapper changedActionWrapper)
                changedActionWrapper.Settings = changedController.ActionWrapper.Settings;

            // Takes a snapshot of the wrappers, in order, before the controllers are disposed.
            // Controllers whose Tag is not an ActionWrapper are dropped.
            var actions = this.ActionsViewControllers.Select(c => c.Tag).OfType<ActionWrapper>().ToArray();

            foreach (var controller in this.ActionsViewControllers)
                this.DisposeActionController(controller);
            
            this.ActionsViewControllers.Clear();
            // Every controller is rebuilt, not only the one that changed.
            this.ActionsViewControllers.AddRange(actions.Select(this.CreateActionViewController));
        }

        private CustomActionTemplateViewController CreateActionViewController(object arg)
        {
            // Returns null for anything that is not an ActionWrapper.
            if (arg is not ActionWrapper item)
                return null;

            var controller = CustomActionTemplateViewController.Create(this.browser, item, columns: null, parentId: "actions");
            // All enum values minus the seven forbidden ones.
            controller.RegisteredActions = Enum.GetValues<CustomActionType>().Except(forbiddenActions).ToArray();
            controller.Initialize();
            controller.Populate();
            // The Tag keeps the wrapper so that a later rebuild can recover it.
            controller.Tag = item;
            // Matched by the unsubscribe in DisposeActionController.
            controller.ActionTypeChanged += this.ControllerOnActionTypeChanged;
            _ = this.Bind(controller, "deleteCommand").ApplyValue();

            return controller;
        }

        private void DisposeActionController(CustomActionTemplateViewController controller )
        {
            // Unsubscribing before disposal stops a disposed controller from calling back into
            // this view.
            controller.ActionTypeChanged -= this.ControllerOnActionTypeChanged;
            controller.Dispose();
        }
    }
}
