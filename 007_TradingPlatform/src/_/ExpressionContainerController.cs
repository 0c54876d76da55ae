/*
 * Manages the lists of expressions held in an expression container. New lists are created through
 * list controllers that share this controller's context. Existing lists can also be wrapped
 * without being added again.
 */
namespace 난;

using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.Expressions;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers.ExpressionControllers.Builders;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers.ExpressionControllers.Extensions;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers.ExpressionControllers.Models;

internal class ExpressionContainerController
{
	public bool IsActive { get; set; }
	public IExpressionContainer ExpressionContainer { get; set; }
	private readonly ExpressionContainerViewControllerContext context;

	public ExpressionContainerController(ExpressionContainerViewControllerContext context)
	{
		this.context = context;
		// A new controller starts out active.
		IsActive = true;
	}

	internal ExpressionListController AddList()
	{
		ExpressionListController subExpression = new(context);
		// ExpressionContainer must be assigned before AddList or RemoveList is called, otherwise
		// dereferencing it throws.
		ExpressionContainer.ExpressionLists.Add(subExpression.ExpressionList);
		return subExpression;
	}

	internal ExpressionListController WrapList(IExpressionList expressionList)
	{
		// Wrapping does not add the list to the container.
		return new ExpressionListController(expressionList, context);
	}

	internal void RemoveList(ExpressionListController subExpression)
	{
		ExpressionContainer.ExpressionLists.Remove(subExpression.ExpressionList);
	}
}
