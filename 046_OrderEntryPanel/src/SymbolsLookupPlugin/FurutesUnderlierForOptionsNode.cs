/*
 * A futures underlier node for browsing options. It hides futures contracts that have no available
 * options and shows each remaining contract as an OptionsUnderlierNode.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Renderers.GDI.Tree;

namespace SymbolsLookupPlugin
{
    internal class FurutesUnderlierForOptionsNode : FuturesUnderlierNode
    {
        /// <summary>
        /// When false, each child starts collapsed with a loading placeholder. When true, children
        /// are left as they were created.
        /// </summary>
        public bool IsOptionMode { get; set; } = false;

        public FurutesUnderlierForOptionsNode(Symbol underlier, bool isSearch) : base(underlier, isSearch)
        {
        }

        public FurutesUnderlierForOptionsNode(string root, string exchangeId, string connectionId, bool isSearch) : base(root, exchangeId, connectionId, isSearch)
        {
        }

        protected override bool SkipContract(Symbol futuresContract)
        {
            // A contract is skipped only when its AvailableOptions is None.
            return futuresContract.AvailableOptions == AvailableDerivatives.None;
        }

        protected override TreeNode CreateChildNode(Symbol futures)
        {
            var node = new OptionsUnderlierNode(futures);
            if (!IsOptionMode)
            {
                node.Collapsed = true;
                node.Nodes.Add(SymbolsLookupPlugin.CreateLoadingNode());
            }
            return node;
        }
    }
}
