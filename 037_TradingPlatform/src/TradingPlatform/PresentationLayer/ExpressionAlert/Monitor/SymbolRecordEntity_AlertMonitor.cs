/*
 * Base for monitors tied to one symbol. It stores the symbol given at construction and, in
 * Configure, replaces it with the instance the core returns for that symbol's info, leaving a null
 * symbol unchanged.
 */
namespace TradingPlatform.PresentationLayer.ExpressionAlert.Monitor
{
    using BusinessLayer;
    internal abstract class SymbolRecordEntity_AlertMonitor<T> : SimpleEntity_AlertMonitor<T> where T : IComparable
    {
        protected Symbol _symbol;
        protected SymbolRecordEntity_AlertMonitor(Symbol entity)
        {
            _symbol = entity;
        }

        public override void Configure()
        {
            base.Configure();
            if (_symbol == null)
                return;
            _symbol = Core.Instance.GetSymbol(_symbol.CreateInfo());
        }
    }
}
