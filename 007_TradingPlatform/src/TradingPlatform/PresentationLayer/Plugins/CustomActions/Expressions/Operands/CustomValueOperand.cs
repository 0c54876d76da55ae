using System;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.Expressions;

namespace TradingPlatform.PresentationLayer.Plugins.CustomActions.Expressions.Operands
{
	/// <summary>
	/// Represents a custom expression operand that holds a value of a specified type and supports comparison operations.
	/// </summary>
	/// <typeparam name="TValue">The type of the value held by the operand. Must implement <see cref="IComparable"/>.</typeparam>
	public abstract class CustomValueOperand<TValue> : IExpressionOperand where TValue : IComparable
	{
		#region IExpressionOperand
		/// <inheritdoc />
		public string Group => CA.branch.operand.custom.group;

		/// <inheritdoc />
		public string Title => Name;

		/// <inheritdoc />
		public string Description => Name;

		/// <inheritdoc />
		public ExpressionOperandType OperandType => ExpressionOperandType.Binary;

		/// <inheritdoc />
		public ExpressionOperandSide OperandSide => ExpressionOperandSide.Both;
		#endregion

		/// <summary>
		/// Initializes a new instance of the <see cref="CustomValueOperand{TValue}"/> class with the specified value.
		/// </summary>
		/// <param name="value">The value to initialize the operand with.</param>
		protected CustomValueOperand(TValue value)
		{
			// Every derived type sets its value only through this constructor or the copy
			// constructor. The TValue constraint to IComparable lets comparisons of values of the
			// same type work.
			Value = value;
		}

		#region IClonable
		/// <summary>
		/// Initializes a new instance of the <see cref="CustomValueOperand{TValue}"/> class by copying the value from another operand.
		/// </summary>
		/// <param name="origin">The origin operand to copy the value from.</param>
		protected CustomValueOperand(CustomValueOperand<TValue> origin)
		{
			// The value is assigned directly, so for a reference type such as string both operands
			// hold the same reference.
			Value = origin.Value;
		}

		/// <inheritdoc />
		public abstract object Clone();
		#endregion

		/// <summary>
		/// Gets the descriptive name associated with the value type.
		/// </summary>
		public abstract string Name { get; }

		/// <summary>
		/// Gets the data type of the expression operand.
		/// </summary>
		public abstract ExpressionOperandDataType DataType { get; }

		/// <summary>
		/// Gets or sets the value associated with this instance.
		/// </summary>
		public TValue Value { get; set; }

		#region ICustomizable
		/// <summary>
		/// Gets or sets the collection of setting items for the custom value.
		/// </summary>
		public abstract IList<SettingItem> Settings { get; set; }
		#endregion

		/// <summary>
		/// Returns a string that represents the current value.
		/// </summary>
		/// <returns>
		/// A string representation of the current value, or <c>null</c> if the value is <c>null</c>.
		/// </returns>
		public override string ToString() => Value?.ToString();
	}
}
