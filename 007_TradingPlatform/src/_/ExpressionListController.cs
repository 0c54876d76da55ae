/*
 * Manages one expression list and produces builders for its expressions. Expressions come either
 * from the context's optional builder factory or from a default BinaryExpressionBuilder.
 * CreateDefaultBuilder fills in a new binary expression's missing operands and condition from the
 * context before wrapping it.
 */
namespace 난;

using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.Expressions;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers.ExpressionControllers.Builders;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers.ExpressionControllers.Extensions;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers.ExpressionControllers.Models;

internal class ExpressionListController
{
	private readonly IExpressionList expressionList;
	public IExpressionList ExpressionList => expressionList;
	private readonly ExpressionContainerViewControllerContext context;

	public ExpressionListController(ExpressionContainerViewControllerContext context) 
	{
		this.context = context;
		// A fresh list comes from the context's factory.
		expressionList = this.context.Factory.CreateExpressionList();
	}

	public ExpressionListController(IExpressionList expressionList, ExpressionContainerViewControllerContext context) : this(context)
	{ 
		// The chained constructor has already created a list through the factory, and this
		// assignment replaces it with the passed list.
		this.expressionList = expressionList; 
	}

	internal ExpressionBuilder CreateBuilder(IExpression expression) =>
		context.ExpressionBuilderFactory?.Invoke(expression) ??
		new 냣.BinaryExpressionBuilder(expression, context);
	internal ExpressionBuilder CreateDefaultBuilder()
	{
		var binaryExpression = context.Factory.CreateBinaryExpression();

		if (binaryExpression.LeftOperand == null)
			binaryExpression.LeftOperand = context.AvailableOperands.First().Clone() as IExpressionOperand;			

		var availableConditions = context.Factory.GetAvailableConditions(binaryExpression.LeftOperand.DataType);
		if (!availableConditions.Contains(binaryExpression.Condition))
			binaryExpression.Condition = availableConditions.FirstOrDefault();

		if (binaryExpression.RightOperand == null && binaryExpression.LeftOperand.OperandType == ExpressionOperandType.Binary)
			binaryExpression.RightOperand = context.AvailableOperands.Where(operand => operand.IsSuitableForRightSide(binaryExpression.LeftOperand.DataType)).First().Clone() as IExpressionOperand;

		// Operands are initialized only after both sides are set.
		if (binaryExpression.LeftOperand is IInitializable initializableLeft)
            initializableLeft.Initialize(context);
		if (binaryExpression.RightOperand is IInitializable initializableRight)
			initializableRight.Initialize(context);

		return CreateBuilder(binaryExpression);
	}

	internal void AddExpression(ExpressionBuilder builder)
	{
		// A null builder, or one without an expression, is ignored.
		if (builder?.Expression == null)
			return;

		ExpressionList.Expressions.Add(builder.Expression);
	}
	internal void RemoveExpression(ExpressionBuilder builder)
	{
		ExpressionList.Expressions.Remove(builder.Expression);
	}
}
