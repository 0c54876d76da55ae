/*
 * Adapts Symbol to the generic 냣냧 settings base. It builds the symbol setting item, lists fields
 * through SymbolOperand.GetFields, and rebuilds a SymbolOperand from the symbol and string field
 * values it reads back from the items.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.Expressions;
using TradingPlatform.PresentationLayer.Plugins.CustomActions.Expressions.Operands;
namespace 난;

internal class SymbolEntitySettings : 냣.냣냧<Symbol>
{
    override protected string EntityName => g.qf.낰냋();

    override protected SettingItem 낿(Symbol entity)
    {
        return new SettingItemSymbol(EntityName, entity, 0)
        {
            Text = g.qf.넄(),
            SortIndex = 10
        };
    }

    override protected List<SelectItem> 낒(Symbol entity)
    {
        return SymbolOperand.GetFields(entity);
    }

    override protected IExpressionOperand 낿(IList<SettingItem> a)
    {
        var b = a.GetValue<Symbol>([EntityName]);
        var c = a.GetValue<string>([g.qf.낰낟()]);

        return new SymbolOperand(b, c);
    }

    override protected void 낿(SettingItem a)
    {
        if (a is SettingItemDouble)
        {
            // Double items get a SymbolPriceRelation on the symbol and field items, so their value
            // can be prefilled when either of those changes. The base handling still runs
            // afterwards.
            a.Relation = new SymbolPriceRelation(g.qf.낰냋(), g.qf.낰낟());
        }

        base.낿(a);
    }
}
