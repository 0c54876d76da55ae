/*
 * Renders an expression list as HTML, with one child template controller per expression builder, a
 * tools bar and an optional add button. Population walks the list's expressions, gets a builder
 * for each from the list builder, and creates, initializes and populates a child controller for
 * it, keyed by that builder. Each builder's Removed event comes back here to dispose its
 * controller and drop the expression, after a Yes confirmation when one is required. Clearing asks
 * the list builder for a fresh builder and shows it once it is built. Dispose tears down the
 * children and removes this element from the widget.
 */
namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers.ExpressionControllers
{
    using System;
    using System.Collections.Generic;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.PresentationLayer.Plugins.ViewControllers.ExpressionControllers.Builders;
    using TradingPlatform.PresentationLayer.Plugins.ViewControllers.ExpressionControllers.Models;

    /// <summary>
    /// This controller manages view template controllers for ExpressionBuilder.
    /// </summary>
    class ExpressionContainerViewController : TemplateViewController
    {
        /// <summary>
        /// Child controllers keyed by their builder. OnRemoved finds the controller to dispose
        /// through this key, and the entry count drives IsEmpty.
        /// </summary>
        private readonly Dictionary<ExpressionBuilder, ExpressionTemplateViewController> controllers;
        /// <summary>
        /// Fixed at construction. It gates both creation of the add button controller in
        /// OnInitialize and its teardown in Dispose, so the two checks must stay in step.
        /// </summary>
        private readonly bool isAddExpressionButtonEnabled;
        /// <summary>
        /// Passed unchanged to every child template controller created in OnAdded.
        /// </summary>
        private readonly ExpressionContainerViewControllerConfig containerViewControllerConfig;

        private ExpressionListBuilder expressionListBuilder;
        /// <summary>
        /// When true, OnRemoved asks the user before removing an expression. Only code in the same
        /// assembly can set it.
        /// </summary>
        private bool showRemoveConfirmation;

        /// <summary>
        /// Created anew on each OnPopulate and subscribed to for Cleared.
        /// </summary>
        private ExpressionListToolsViewController expressionListToolsViewController;
        private AddExpressionButtonViewController addExpressionButtonController;

        /// <summary>
        /// Represents any items
        /// </summary>
        public bool IsEmpty => controllers.Count == 0;

        /// <summary>
        /// Represents list with expressions
        /// </summary>
        public ExpressionListBuilder ExpressionListBuilder
        {
            get => this.expressionListBuilder;
            private set => this.expressionListBuilder = value;
        }

        /// <summary>
        /// Represents that remove confirmation is shown
        /// </summary>
        public bool ShowRemoveConfirmation
        {
            get => this.showRemoveConfirmation;
            internal set => this.showRemoveConfirmation = value;
        }

        /// <summary>
        /// Occurred when item cleared
        /// </summary>
        public event Action<ExpressionContainerViewController> Cleared;

        /// <summary>
        /// Occurred when any item removed
        /// </summary>
        public event Action<ExpressionContainerViewController> Removed;

        /// <summary>
        /// Occurred when any item added
        /// </summary>
        public event Action<ExpressionContainerViewController> Added;

        /// <summary>
        /// Appended to this controller's ElementId to form the child element id. For example,
        /// ElementId "list" gives "list_expression_ctrl" for every child.
        /// </summary>
        private const string DefaultElementIdSuffix = "_expression_ctrl";

        /// <summary>
        /// Constructor in which is initialized collection of expressions controllers
        /// </summary>
        public ExpressionContainerViewController(
            IHtmlBindable widget, 
            ExpressionListBuilder builder,
            ExpressionContainerViewControllerConfig config, 
            string elementIdSuffix = null,
            bool isAddButtonEnabled = false)
            : base(widget, ExpressionTemplateViewController.DeclarationHtmlTemplateName, elementIdSuffix)
        {
            this.ExpressionListBuilder = builder;
            this.containerViewControllerConfig = config;
            this.isAddExpressionButtonEnabled = isAddButtonEnabled;

            // Starts empty. Entries appear only through OnAdded(ExpressionBuilder) during
            // population or clearing.
            this.controllers = new Dictionary<ExpressionBuilder, ExpressionTemplateViewController>();
        }

        /// <summary>
        /// Occurs during object initialization
        /// </summary>
        protected override void OnInitialize()
        {
            // Populate is called here only when the add button is enabled. Otherwise the children
            // and tools bar appear only once a caller invokes Populate.
            if (this.isAddExpressionButtonEnabled)
            {
                this.addExpressionButtonController = new AddExpressionButtonViewController(this.BindedObject, HtmlTemplateNames.AddExpressionButton, this.ElementIdSuffix);
                // This method group binds to the overload taking the button controller, which only
                // raises Added and creates no child controller.
                this.addExpressionButtonController.Added += this.OnAdded;
                this.addExpressionButtonController.Initialize();
                this.Populate();
            }

            base.OnInitialize();
        }

        /// <summary>
        /// Occurs when controller should populate template to UI widget
        /// Generates view controller for each expression builder, which initialize/populate itself
        /// </summary>
        protected override void OnPopulate()
        {
            base.OnPopulate();

            // Each stored expression is handed to the list builder, which returns the builder that
            // OnAdded wraps in a view controller.
            foreach (var expression in this.ExpressionListBuilder.ExpressionList.Expressions)
            {
                var expressionBuilder = this.ExpressionListBuilder.AddExpression(expression);
                this.OnAdded(expressionBuilder);
            }

            this.expressionListToolsViewController = new ExpressionListToolsViewController(this.BindedObject, this.ElementId);
            this.expressionListToolsViewController.Initialize();
            this.expressionListToolsViewController.Populate();
            // IsFirst is true only when the list holds no expressions. For example, a count of 0
            // gives true and a count of 2 gives false.
            this.expressionListToolsViewController.IsFirst = this.ExpressionListBuilder.ExpressionList.Expressions.Count == 0 ;
            this.expressionListToolsViewController.Cleared += this.OnCleared;
        }

        /// <summary>
        /// Releases resources
        /// </summary>
        public override void Dispose()
        {
            base.Dispose();

            // Mirrors the guard in OnInitialize. Without it, addExpressionButtonController would
            // be null here when the button is disabled.
            if (this.isAddExpressionButtonEnabled)
            {
                this.addExpressionButtonController.Added -= this.OnAdded;
                this.addExpressionButtonController.Dispose();
            }

            foreach (var expressionControllerItem in this.controllers)
            {
                var builder = expressionControllerItem.Key;
                var controller = expressionControllerItem.Value;
                // Detaching first means a later Removed from this builder no longer reaches a
                // container whose children are gone.
                builder.Removed -= this.OnRemoved;
                controller.Dispose();
            }

            this.controllers.Clear();
            // Runs after the children are disposed and removes this controller's own element from
            // the widget by its ElementId.
            this.BindedObject.UpdateHtml(this.ElementId, HtmlAction.RemoveElement, string.Empty);
        }

        /// <summary>
        /// Occurs when any item removed
        /// </summary>
        private void OnRemoved(object sender, EventArgs e)
        {
            var builder = sender as ExpressionBuilder;

            // Events from a sender that is not an ExpressionBuilder, or from a builder no longer
            // tracked, are ignored. This makes a repeated Removed a no-op.
            if (builder is null || !this.controllers.TryGetValue(builder, out var controller))
                return;

            if (this.ShowRemoveConfirmation)
            {
                // Removal is deferred to the callback, and only a Yes result removes anything. Any
                // other result leaves the builder and its controller in place.
                Application.Instance.Notifications.ShowConfirmation(loc._(Texts.Str_AreYouSureYouWantToRemoveThisExpression, null, Texts.Str_Remove), result =>
                {
                    if (result == MessageBoxResult.Yes)
                    {
                        this.DoRemoved(builder, controller);
                    }
                }, null);
            }
            else
            {
                this.DoRemoved(builder, controller);
            }
        }

        /// <summary>
        /// Occurs when expressions are cleared
        /// </summary>
        private void OnCleared(ExpressionListToolsViewController sender)
        {
            // clear expression list
            var builder = this.ExpressionListBuilder.Clear();
            // reinit expression view
            builder.Build(() => {
                // Runs only after the new builder finishes building. The builder is added to the
                // list first, so that OnAdded's IndexOf can find its expression.
                this.ExpressionListBuilder.AddExpression(builder);
                this.OnAdded(builder);
                this.Cleared?.Invoke(this);
            });
        }

        /// <summary>
        /// Occurs when expressions are added
        /// </summary>
        private void OnAdded(AddExpressionButtonViewController sender)
        {
            this.Added?.Invoke(this);
        }

        /// <summary>
        /// Occurs when builder is added
        /// </summary>
        private void OnAdded(ExpressionBuilder builder)
        {
            // The child id is this ElementId plus the shared suffix, so the child elements sit
            // under this container's element.
            var controller = new ExpressionTemplateViewController(this.BindedObject, builder, this.containerViewControllerConfig, this.ElementId + DefaultElementIdSuffix);
            // IndexOf returns -1 when the expression is not in the list, which makes IsFirst
            // false. Only index 0 marks the first expression.
            var expIndex = this.ExpressionListBuilder.ExpressionList.Expressions.IndexOf(builder.Expression);
            controller.Initialize();
            // Set after Initialize but before Populate, so the populated view reflects whether
            // this expression is first.
            controller.IsFirst = expIndex==0;
            controller.Populate();
            // The indexer replaces any existing entry for the same builder rather than throwing.
            this.controllers[builder] = controller;
            builder.Removed += this.OnRemoved;
        }

        /// <summary>
        /// Occurs when controller and builder for element should be removed
        /// </summary>
        private void DoRemoved(ExpressionBuilder builder, ExpressionTemplateViewController controller)
        {
            // Unsubscribing first stops further Removed events for this builder. The dictionary
            // entry goes before the model change, so IsEmpty is already current when Removed
            // subscribers run.
            builder.Removed -= this.OnRemoved;

            controller.Dispose();
            this.controllers.Remove(builder);
            this.ExpressionListBuilder.RemoveExpression(builder);
            this.Removed?.Invoke(this);
        }
    }
}
