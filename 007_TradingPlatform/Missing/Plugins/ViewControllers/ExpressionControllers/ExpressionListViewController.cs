using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers.ExpressionControllers.Builders;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers.ExpressionControllers.Models;

namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers.ExpressionControllers
{
    /// <summary>
    /// One list (bracket) of the expression container editor: an editor per expression of the list (the first marked as
    /// first), a button that adds an expression and one that removes the whole list. Absent from the repository; written
    /// from its caller, ExpressionContainerViewController. Its template and element ids are markers made from
    /// their names (the HTML templates are not in the repository).
    /// </summary>
    internal class ExpressionListViewController : TemplateViewController
    {
        private const string TemplateName = "{ExpressionListViewController.TemplateName}";
        private const string ItemsId = "{ExpressionListViewController.ItemsId}";
        private const string AddItemId = "{ExpressionListViewController.AddItemId}";
        private const string RemoveListId = "{ExpressionListViewController.RemoveListId}";
        private const string DividerId = "{ExpressionListViewController.DividerId}";
        private const string ClosedClass = "closed";

        private readonly ExpressionContainerViewControllerConfig config;
        private readonly bool showDivider;
        private readonly ButtonViewController addItemButton;
        private readonly ButtonViewController removeListButton;
        private readonly List<ExpressionTemplateViewController> controllers = new();

        private Action<ExpressionListViewController> onRemoveExpression;
        private Action<ExpressionListViewController> onNewExpressionItem;
        private Action<ExpressionListViewController> onRemoveExpressionItem;

        public ExpressionListViewController(IHtmlBindable bindedObject, ExpressionListBuilder expressionListBuilder, ExpressionContainerViewControllerConfig config, string parentId = null, bool showDivider = false)
            : base(bindedObject, TemplateName, parentId)
        {
            this.ExpressionListBuilder = expressionListBuilder;
            this.config = config;
            this.showDivider = showDivider;
            this.addItemButton = new ButtonViewController(bindedObject, this.ElementId + AddItemId);
            this.removeListButton = new ButtonViewController(bindedObject, this.ElementId + RemoveListId);
        }

        public ExpressionListBuilder ExpressionListBuilder { get; }

        /// <summary>Whether removing an expression asks the user first.</summary>
        public bool ShowRemoveConfirmation { get; set; }

        /// <summary>The list holds no expression.</summary>
        public bool IsEmpty => this.ExpressionListBuilder.ExpressionList.Expressions.Count == 0;

        public void OnRemoveExpression(Action<ExpressionListViewController> handler) => this.onRemoveExpression += handler;
        public void UnsubscribeRemoveExpression(Action<ExpressionListViewController> handler) => this.onRemoveExpression -= handler;
        public void OnNewExpressionItem(Action<ExpressionListViewController> handler) => this.onNewExpressionItem += handler;
        public void UnsubscribeNewExpressionItem(Action<ExpressionListViewController> handler) => this.onNewExpressionItem -= handler;
        public void OnRemoveExpressionItem(Action<ExpressionListViewController> handler) => this.onRemoveExpressionItem += handler;
        public void UnsubscribeRemoveExpressionItem(Action<ExpressionListViewController> handler) => this.onRemoveExpressionItem -= handler;

        protected override void OnInitialize()
        {
            base.OnInitialize();
            this.addItemButton.Initialize();
            this.removeListButton.Initialize();
            this.addItemButton.Click += this.OnAddItemClicked;
            this.removeListButton.Click += this.OnRemoveListClicked;
        }

        /// <summary>Draws an editor for each expression of the list (the list's own expressions, in order).</summary>
        protected override void OnPopulate()
        {
            base.OnPopulate();
            this.addItemButton.Populate();
            this.removeListButton.Populate();
            this.BindedObject.UpdateHtml(this.ElementId + DividerId, this.showDivider ? HtmlAction.RemoveClass : HtmlAction.AddClass, ClosedClass);

            this.ClearControllers();
            foreach (var expression in this.ExpressionListBuilder.ExpressionList.Expressions.ToList())
                this.AddController(this.ExpressionListBuilder.CreateBuilder(expression));
        }

        public override void Dispose()
        {
            this.addItemButton.Click -= this.OnAddItemClicked;
            this.removeListButton.Click -= this.OnRemoveListClicked;
            this.ClearControllers();
            this.addItemButton.Dispose();
            this.removeListButton.Dispose();
            base.Dispose();
            this.BindedObject.UpdateHtml(this.ElementId, HtmlAction.RemoveElement, string.Empty);
        }

        /// <summary>A new expression on the list's defaults; it joins the list once its builder is built (e.g. an operand
        /// picked).</summary>
        private void OnAddItemClicked(object sender, EventArgs e)
        {
            var builder = this.ExpressionListBuilder.CreateDefaultBuilder();
            builder.Build(() =>
            {
                this.ExpressionListBuilder.AddExpression(builder);
                this.AddController(builder);
                this.onNewExpressionItem?.Invoke(this);
            });
        }

        private void OnRemoveListClicked(object sender, EventArgs e) => this.onRemoveExpression?.Invoke(this);

        private void AddController(ExpressionBuilder builder)
        {
            var controller = new ExpressionTemplateViewController(this.BindedObject, builder, this.config, this.ElementId + ItemsId);
            controller.Initialize();
            controller.IsFirst = this.controllers.Count == 0;
            controller.Populate();
            this.controllers.Add(controller);
            builder.Removed += this.OnExpressionRemoved;
        }

        /// <summary>An expression's remove action: asks first when confirmation is on, then drops it from the list.</summary>
        private void OnExpressionRemoved(object sender, EventArgs e)
        {
            var controller = this.controllers.FirstOrDefault(c => c.ExpressionBuilder == sender);
            if (controller == null)
                return;

            if (this.ShowRemoveConfirmation)
                Application.Instance.Notifications.ShowConfirmation(loc._("Are you sure you want to remove this expression?"), result =>
                {
                    if (result == MessageBoxResult.Yes)
                        this.RemoveController(controller);
                });
            else
                this.RemoveController(controller);
        }

        private void RemoveController(ExpressionTemplateViewController controller)
        {
            controller.ExpressionBuilder.Removed -= this.OnExpressionRemoved;
            this.controllers.Remove(controller);
            this.ExpressionListBuilder.RemoveExpression(controller.ExpressionBuilder);
            controller.Dispose();

            // the next expression becomes the first (its label follows)
            if (this.controllers.Count > 0 && !this.controllers[0].IsFirst)
            {
                this.controllers[0].IsFirst = true;
                this.controllers[0].Populate();
            }

            this.onRemoveExpressionItem?.Invoke(this);
        }

        private void ClearControllers()
        {
            foreach (var controller in this.controllers)
            {
                controller.ExpressionBuilder.Removed -= this.OnExpressionRemoved;
                controller.Dispose();
            }
            this.controllers.Clear();
        }
    }
}
