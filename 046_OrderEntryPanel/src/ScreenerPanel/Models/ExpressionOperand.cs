/*
 * A general screener operand whose descriptive fields and settings are copied through Clone;
 * subclasses change identity by overriding the virtual members. Its Settings setter adopts the
 * first list it receives and afterwards only copies values onto those items by name.
 */
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.Expressions;

namespace ScreenerPanel.Models
{
    internal class ExpressionOperand : IExpressionOperand
    {
        public const string CUSTOM_GROUP = "Custom";
        public ExpressionOperand() : base()
        {
            // Operands default to the Double data type until a subclass overrides DataType or a
            // caller sets it.
            DataType = ExpressionOperandDataType.Double;
        }

        protected ExpressionOperand(ExpressionOperand origin)
        {
            Name = origin.Name;
            Title = origin.Title;
            Description = origin.Description;
            Group = origin.Group;
            OperandType = origin.OperandType;
            DataType = origin.DataType;
            OperandSide = origin.OperandSide;
            // Goes through the virtual Settings setter, so in a subclass copy the subclass's
            // setter runs before that subclass's constructor body.
            Settings = origin.Settings?.DeepCopy()?.ToList() ?? new List<SettingItem>();
        }

        public virtual string Name { get; set; }

        public virtual string Title { get; set; }

        public virtual string Description { get; set; }

        public virtual string Group { get; set; }

        public virtual ExpressionOperandType OperandType { get; set; }

        public virtual ExpressionOperandDataType DataType { get; set; }

        public virtual ExpressionOperandSide OperandSide { get; set; }

        private IList<SettingItem> settings;
        public virtual IList<SettingItem> Settings
        {
            get => settings;
            set
            {
                // The first list assigned becomes the item set for good; later lists only supply
                // values, items missing from them keep their values, and extra items are ignored.
                if (settings == null)
                {
                    settings = value;
                }
                var provider = new SettingsHolder(value);
                foreach (var ourItem in settings)
                {
                    if (provider.TryGetValue(ourItem.Name, out var providerItem))
                    {
                        ourItem.Value = providerItem.Value;
                    }
                }
            }
        }

        public virtual object Clone()
        {
            return new ExpressionOperand(this);
        }
    }
}
