using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.Expressions;

namespace TradingPlatform.PresentationLayer.Plugins.CustomActions.Expressions.Operands
{
	/// <summary>
	/// Represents a custom string operand that holds a string value for use in expressions.
	/// </summary>
	public class CustomStringOperand : CustomValueOperand<string>
	{
		/// <inheritdoc />
		public override string Name => CA.branch.operand.custom.@string;

		/// <inheritdoc />
		public override ExpressionOperandDataType DataType => ExpressionOperandDataType.String;

		/// <summary>
		/// Initializes a new instance of the <see cref="CustomStringOperand"/> class.
		/// </summary>
		/// <param name="value">The initial string value to assign to the operand. If not specified, an empty string is used.</param>
		public CustomStringOperand(string value = "") : base(value)
		{
		}

		/// <summary>
		/// Gets or sets the collection of setting items for the custom string value.
		/// </summary>
		public override IList<SettingItem> Settings
		{
			// The text is edited as is, and the default value is an empty string, not null.
			get =>
			[
				new SettingItemString(CA.common.value, Value)
			];
			// If the value entry is missing from the incoming settings, the current text is kept.
			set => Value = value.GetValueOrDefault(Value, CA.common.value);
		}

		#region ICloneable
		private CustomStringOperand(CustomStringOperand origin) : base(origin)
		{
		}

		/// <inheritdoc />
		public override object Clone() => new CustomStringOperand(this);
		#endregion
	}
}
