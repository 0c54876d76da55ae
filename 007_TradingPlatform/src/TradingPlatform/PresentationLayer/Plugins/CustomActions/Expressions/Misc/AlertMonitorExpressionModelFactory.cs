using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.Expressions;
using TradingPlatform.PresentationLayer.Plugins.CustomActions.Expressions.Operands;

namespace TradingPlatform.PresentationLayer.Plugins.CustomActions.Expressions.Misc
{
	/// <summary>
	/// A factory class that provides methods for creating expression models and retrieving settings for alert monitoring.
	/// </summary>
	public class AlertMonitorExpressionModelFactory : IExpressionModelFactory
	{
		/// <summary>
		/// Created lazily without locking, so concurrent first calls can each create an instance.
		/// The factory holds no state, so the last one written simply wins.
		/// </summary>
		private static IExpressionModelFactory instance;
		/// <summary>
		/// Provides singleton access to an instance of <see cref="IExpressionModelFactory"/> for alert monitoring expressions.
		/// </summary>
		public static IExpressionModelFactory Instance => instance ?? (instance = new AlertMonitorExpressionModelFactory());

		/// <summary>
		/// Creates a new expression list containing a single default binary expression.
		/// </summary>
		public IExpressionList CreateExpressionList() => new AlertMonitorExpressionList
		{
			Expressions = { CreateBinaryExpression() }
		};

		/// <summary>
		/// Creates a default binary expression that compares a symbol field with a custom double value using the cross condition.
		/// </summary>
		public IBinaryExpression CreateBinaryExpression() => new AlertMonitorBinaryExpression
		{
			LeftOperand = new SymbolOperand(default, CA.branch.last),
			Condition = ExpressionOperandCondition.Cross,
			RightOperand = new CustomDoubleOperand(),
		};

		/// <summary>
		/// Returns the settings of the specified operand.
		/// </summary>
		public IList<SettingItem> GetMainSettings(IExpressionOperand operand) => operand.Settings;

		/// <summary>
		/// Returns all available operand conditions.
		/// </summary>
		public IEnumerable<ExpressionOperandCondition> GetAvailableOperandConditions() => availableConditions;

		/// <summary>
		/// Computed once, and every enum value is offered with no filtering, in the order
		/// Enum.GetValues returns them.
		/// </summary>
		private static readonly IEnumerable<ExpressionOperandCondition> availableConditions
			= System.Enum.GetValues(typeof(ExpressionOperandCondition)).Cast<ExpressionOperandCondition>().ToArray();
	}
}
