using System;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.Expressions;

namespace TradingPlatform.PresentationLayer.Plugins.CustomActions.Expressions.Operands
{
	/// <summary>
	/// Represents a date and time value that can be used as an operand in expressions.
	/// </summary>
	public class CustomDateTimeOperand : CustomValueOperand<DateTime>
	{
		/// <inheritdoc />
		public override string Name => CA.branch.operand.custom.datetime;

		/// <inheritdoc />
		public override ExpressionOperandDataType DataType => ExpressionOperandDataType.DateTime;

		/// <summary>
		/// Initializes a new instance of the <see cref="CustomDateTimeOperand"/> class with the specified <see cref="DateTime"/> value.
		/// </summary>
		/// <param name="value">The <see cref="DateTime"/> value to initialize the operand with.</param>
		public CustomDateTimeOperand(DateTime value = default) : base(value)
		{
		}

		/// <summary>
		/// Gets or sets the collection of setting items for the custom date and time value.
		/// </summary>
		public override IList<SettingItem> Settings
		{
			// The date is edited as a single value with no range limits set here.
			get =>
			[
				new SettingItemDateTime(CA.common.value, Value)
			];
			// If the value entry is missing from the incoming settings, the current date is kept.
			set => Value = value.GetValueOrDefault(Value, CA.common.value);
		}

		#region ICloneable
		private CustomDateTimeOperand(CustomDateTimeOperand origin) : base(origin)
		{
		}

		/// <inheritdoc />
		public override object Clone() => new CustomDateTimeOperand(this);
		#endregion
	}
}
