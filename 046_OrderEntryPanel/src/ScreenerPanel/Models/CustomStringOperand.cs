/*
 * A custom right-side string operand for screener conditions. Its name, title and group are fixed
 * to the constant ID and the Custom group, and its single setting item carries the string Value
 * that Settings reads and writes.
 */
using System;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.Expressions;

namespace ScreenerPanel.Models
{
    internal class CustomStringOperand : ExpressionOperand, ICustomExpressionOperand<string>
    {
        public const string ID = "Custom string";
        public override string Name => ID;

        public override string Title => ID;

        public override string Group => CUSTOM_GROUP;

        public string Value { get; private set; }

        public override ExpressionOperandType OperandType => ExpressionOperandType.Custom; 

        public override ExpressionOperandDataType DataType => ExpressionOperandDataType.String;

        public override ExpressionOperandSide OperandSide => ExpressionOperandSide.Right;

        public CustomStringOperand() : base()
        {
            Value = string.Empty;
        }

        public override IList<SettingItem> Settings
        {
            get
            {
                // Builds a new one-item list on each read, so edits to the returned item change
                // nothing until the list is assigned back through the setter.
                return [new SettingItemString(nameof(Value), Value)
                {
                    SeparatorGroup = new SettingItemSeparatorGroup("main"),
                    Text = Title,
                }];
            }
            set
            {
                var valueItem = value.GetItemByName(nameof(Value));
                Value = (string)valueItem.Value;
            }
        }

        private CustomStringOperand(CustomStringOperand origin) : base(origin)
        {
            // Runs after the base copy constructor, whose Settings assignment has already
            // dispatched to this class's overridden setter; this line then sets Value straight
            // from the origin.
            Value = origin.Value;
        }

        public override object Clone()
        {
            return new CustomStringOperand(this);
        }
    }
}
