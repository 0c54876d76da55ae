using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.Expressions;

namespace TradingPlatform.PresentationLayer.Plugins.CustomActions.Expressions.Operands
{
	/// <summary>
	/// Represents a custom operand that holds a double value for use in expressions.
	/// </summary>
	public class CustomDoubleOperand : CustomValueOperand<double>
	{
		/// <inheritdoc />
		public override string Name => CA.branch.operand.custom.@double;

		/// <inheritdoc />
		public override ExpressionOperandDataType DataType => ExpressionOperandDataType.Double;

		/// <summary>
		/// Initializes a new instance of the <see cref="CustomDoubleOperand"/> class with the specified value.
		/// </summary>
		/// <param name="value">The double value to initialize the operand with. Defaults to 0.0 if not specified.</param>
		public CustomDoubleOperand(double value = default) : base(value)
		{
		}

		/// <summary>
		/// Gets or sets the collection of setting items for the custom double value.
		/// </summary>
		public override IList<SettingItem> Settings
		{
			get =>
			[
				new SettingItemDouble(CA.common.value, Value)
				{
					// The editor allows the whole double range with a step of 1e-8, which matches
					// the 8 decimal places shown. For example, a value of 1.23456789 is shown in
					// full.
					Minimum = double.MinValue,
					Maximum = double.MaxValue,
					Increment = 0.00000001,
					DecimalPlaces = 8
				}
			];
			// If the value entry is missing from the incoming settings, the current number is
			// kept.
			set => Value = value.GetValueOrDefault(Value, CA.common.value);
		}

		#region ICloneable
		private CustomDoubleOperand(CustomDoubleOperand origin) : base(origin)
		{
		}

		/// <inheritdoc />
		public override object Clone() => new CustomDoubleOperand(this);
		#endregion
	}
}
