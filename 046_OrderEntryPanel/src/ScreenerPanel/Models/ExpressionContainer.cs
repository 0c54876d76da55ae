/*
 * Holds a named set of expression lists with enabled and collapsed flags; ExpressionLists starts
 * empty, while Name and Settings stay null until assigned.
 */
using TradingPlatform.BusinessLayer;
using System.Collections.Generic;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.Expressions;

namespace ScreenerPanel.Models
{
    internal class ExpressionContainer : IExpressionContainer
    {
        public ExpressionContainer()
        {
            ExpressionLists= new List<IExpressionList>();
        }

        public string Name { get; set; }

        public bool Enabled { get; set; }

        public bool Collapsed { get; set; }

        public IList<IExpressionList> ExpressionLists { get; set; }

        public IList<SettingItem> Settings { get; set; }
    }
}
