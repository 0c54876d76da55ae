using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.Expressions;

namespace TradingPlatform.PresentationLayer.Plugins.CustomActions.Expressions.Operands
{
	/// <summary>
	/// Represents a custom integer operand that can be used in expressions.
	/// </summary>
	public class CustomIntegerOperand : CustomValueOperand<int>
	{
		/// <inheritdoc />
		public override string Name => CA.branch.operand.custom.integer;

		/// <inheritdoc />
		public override ExpressionOperandDataType DataType => ExpressionOperandDataType.Integer;

		/// <summary>
		/// Initializes a new instance of the <see cref="CustomIntegerOperand"/> class with the specified integer value.
		/// </summary>
		/// <param name="value">The integer value to initialize the operand with. Defaults to 0.</param>
		public CustomIntegerOperand(int value = default) : base(value)
		{
		}

		/// <summary>
		/// Gets or sets the collection of setting items for the custom integer value.
		/// </summary>
		public override IList<SettingItem> Settings
		{
			get =>
			[
				new SettingItemInteger(CA.common.value, Value)
				{
					// The full int range is allowed in whole steps of 1.
					Minimum = int.MinValue,
					Maximum = int.MaxValue,
					Increment = 1
				}
			];
			// If the value entry is missing from the incoming settings, the current number is
			// kept.
			set => Value = value.GetValueOrDefault(Value, CA.common.value);
		}

		#region ICloneable
		private CustomIntegerOperand(CustomIntegerOperand origin) : base(origin)
		{
		}

		/// <inheritdoc />
		public override object Clone() => new CustomIntegerOperand(this);
		#endregion
	}
}
