/*
 * Serves as the base for the per-mode scalper level calculators. Create maps a
 * ScalperLevelCalculatorType to one of five concrete subclasses that share a Level2ModelBase, and
 * each subclass implements Calculate for a ladder level item. GetOrderId gives subclasses an order
 * key that prefers an identifier stored in the order's additional info.
 */
using System;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins.Scalper.Calculators;
using TradingPlatform.PresentationLayer.Renderers.LadderView.Model;

namespace TradingPlatform.PresentationLayer.Plugins.Scalper;

internal abstract class ScalperLevelCalculator : IDisposable
{
    private const string OrderIdInfoKey = "<unreadable>";

    protected readonly Level2ModelBase Level2Model;

    public abstract double Calculate(ScalperLevelItem item);

    public static ScalperLevelCalculator Create(ScalperLevelCalculatorType type, Level2ModelBase model)
    {
        switch (type)
        {
            case ScalperLevelCalculatorType.Mode1:
                return new Mode1LevelCalculator(model);
            case ScalperLevelCalculatorType.Mode2:
                return new Mode2LevelCalculator(model);
            case ScalperLevelCalculatorType.Mode3:
                return new Mode3LevelCalculator(model);
            case ScalperLevelCalculatorType.Mode4:
                return new Mode4LevelCalculator(model);
            case ScalperLevelCalculatorType.Mode5:
                return new Mode5LevelCalculator(model);
            default:
                // Any other type yields null, so callers must handle a missing calculator.
                return null;
        }
    }

    protected ScalperLevelCalculator(Level2ModelBase model)
    {
        Level2Model = model;
    }

    public virtual void Dispose()
    {
    }

    protected string GetOrderId(IOrder order)
    {
        var additionalInfo = order.AdditionalInfo;
        var infoValue = ((AdditionalInfoItemBasic)additionalInfo?.FirstOrDefault(i => ((AdditionalInfoItemBasic)i).Id == OrderIdInfoKey))?.Value;
        // Falls back to the order's own Id when AdditionalInfo is null, when no item matches the
        // key, or when the stored value is not a string.
        return infoValue as string ?? order.Id;
    }
}
