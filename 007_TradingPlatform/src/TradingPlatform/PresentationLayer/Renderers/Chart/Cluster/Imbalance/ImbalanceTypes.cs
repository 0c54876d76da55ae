/*
 * Holds Type objects for the stacked imbalance renderer class, its level interface and its
 * renderer enum, as public static fields that stay writable.
 */
using System;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Cluster.Imbalance
{
    static class ImbalanceTypes
    {
        public static Type StackedImbalanceRendererType = typeof(StackedImbalanceRenderer);
        public static Type StackedImbalanceLevelType = typeof(IStackedImbalanceLevel);
        public static Type StackedImbalanceRendererEnumType = typeof(StackedImbalanceRendererEnum);
    }
}
