using System;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers
{
    /// <summary>
    /// Represents a class for set filtration to search symbol.
    /// </summary>
    public class SymbolLookupViewControllerFiltration
    {
        /// <summary>
        /// Plain holder passed to the symbol lookup as "filtration". Each list may be null, and no
        /// rule for combining the criteria is shown here.
        /// </summary>
        private List<SymbolType> symbolTypelist;
        private List<ConnectionType> connectionTypelist;
        private List<string> connectionIds;
        private List<string> exchangesNames;
        /// <summary>
        /// Filtration type that is passed along with the lists.
        /// </summary>
        private SymbolLookupViewControllerFiltrationType filtrationType;

        /// <summary>
        /// Sets <see cref="List{SymbolType}"/>.
        /// </summary>
        public List<SymbolType> SymbolTypelist
        {
            get { return this.symbolTypelist; }
            set { this.symbolTypelist = value; }
        }

        /// <summary>
        /// Sets <see cref="List{ConnectionType}"/>.
        /// </summary>
        public List<ConnectionType> ConnectionTypelist
        {
            get { return this.connectionTypelist; }
            set { this.connectionTypelist = value; }
        }

        /// <summary>
        /// Sets <see cref="List{String}"/>.
        /// </summary>
        public List<string> ConnectionIds
        {
            get { return this.connectionIds; }
            set { this.connectionIds = value; }
        }

        /// <summary>
        /// Sets <see cref="List{String}"/>.
        /// </summary>
        public List<string> ExchangesNames
        {
            get { return this.exchangesNames; }
            set { this.exchangesNames = value; }
        }

        /// <summary>
        /// Sets <see cref="SymbolLookupViewControllerFiltrationType"/>.
        /// </summary>
        public SymbolLookupViewControllerFiltrationType FiltrationType
        {
            get { return this.filtrationType; }
            set { this.filtrationType = value; }
        }

    }
}
