/*
 * Holds a constant number the user types in, usable on either side of an expression as a Number
 * parameter in the custom group. Its single "Value" setting is built fresh on each read of
 * Settings and read back by name on write. Clone goes through the private copy constructor, so the
 * copy keeps Value.
 */
using ScreenerPanel.Models;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;

namespace ScreenerPanel.Models
{
    class CustomDoubleOperand : ExpressionOperand, ICustomExpressionOperand<double>
    {
        public const string ID = "Custom number";

        public override string Name => ID;
        public override string Title => ID;
        public override string Group => CUSTOM_GROUP;

        /// <summary>
        /// Set only by the Settings setter and the copy constructor.
        /// </summary>
        public double Value { get; private set; }

        public override TradingPlatform.PresentationLayer.Plugins.Abstractions.Expressions.ExpressionOperandType OperandType => TradingPlatform.PresentationLayer.Plugins.Abstractions.Expressions.ExpressionOperandType.Parameter;

        public override TradingPlatform.PresentationLayer.Plugins.Abstractions.Expressions.ExpressionOperandDataType DataType => TradingPlatform.PresentationLayer.Plugins.Abstractions.Expressions.ExpressionOperandDataType.Number;

        public override TradingPlatform.PresentationLayer.Plugins.Abstractions.Expressions.ExpressionOperandSide OperandSide => TradingPlatform.PresentationLayer.Plugins.Abstractions.Expressions.ExpressionOperandSide.Both;

        public override IList<SettingItem> Settings
        {
            get
            {
                List<SettingItem> settingItems = new();
                // Eight decimal places with a 0.00000001 increment let the editor step by the
                // smallest unit it shows, across the full double range.
                settingItems.Add(new SettingItemDouble("Value", Value)
                {
                    DecimalPlaces = 8,
                    Minimum = double.MinValue,
                    Maximum = double.MaxValue,
                    Increment = 0.00000001,
                    Text = Title,
                    SeparatorGroup = new SettingItemSeparatorGroup("main")
                });
                return settingItems;
            }
            set
            {
                var item = value.GetItemByName("Value");
                // Reads the item by the same "Value" name the getter writes and unboxes it as
                // double, so the incoming list must hold a double item under that name.
                Value = (double)item.Value;
            }
        }

        public CustomDoubleOperand() : base() { }

        /// <summary>
        /// Copies Value on top of whatever the base copy constructor carries over; Clone relies on
        /// this.
        /// </summary>
        private CustomDoubleOperand(CustomDoubleOperand origin) : base(origin)
        {
            Value = origin.Value;
        }

        public override object Clone() => new CustomDoubleOperand(this);
    }
}
