using System;
using System.Collections.Generic;

namespace QuoteBoardPanel.Views
{
    /// <summary>
    /// This class presents model is used to display quote board view (ID - unique identifier will be used on view side).
    /// </summary>
    internal sealed class QBoardView
    {
        public Guid ID { get; set; }

        /// <summary>
        /// One entry per rendered bar. Its length decides how many history items are needed before
        /// values are drawn.
        /// </summary>
        public BarView[] Bars { get; set; }

        
        public HeadInfo Head { get; set; }

        
        /// <summary>
        /// Matched against SymbolPrice entries by Id when values are refreshed.
        /// </summary>
        public List<SymbolPriceView> Values { get; set; }

        
        public FontView Font { get; set; }
    }
}
