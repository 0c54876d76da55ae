/*
 * Symbol note variant without a text area. Its SymbolCode always returns the fixed SymbolCodeValue
 * constant, and it reports the SymbolNote drawing type.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    internal class RichSymbolNoteDataCacheTool : SymbolNoteDataCacheTool
    {
        public const string SymbolCodeValue = "\uE93F";

        public override DrawingType Type { get { return DrawingType.SymbolNote; } }

        public RichSymbolNoteDataCacheTool() : base()
        {
            IsTextAreaExist = false;
        }

        public override string SymbolCode
        {
            get 
            {
                return SymbolCodeValue;
            }
        }
    }
}
