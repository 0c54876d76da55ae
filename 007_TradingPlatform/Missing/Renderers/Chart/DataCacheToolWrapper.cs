// Chart centre: the shape the chart reads when a pane is removed (RemoveChartWindow): drawings and panes
// hosted by a drawing wrapper carry it as their Handle; drawings related to a pane name it by its index in the
// wrapper's parameter list, matched on the pane's text. Written from that caller; nothing in this repository hosts
// drawings in a wrapper, so Handle stays null and a removed pane takes no drawings with it.
using System;
using System.Collections.Generic;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public abstract partial class DataCacheTool
    {
        /// <summary>The wrapper hosting the drawing (a DataCacheToolWrapper), if any.</summary>
        public object Handle { get; set; }
    }

    public partial class ChartWindow
    {
        /// <summary>The wrapper hosting the pane (a DataCacheToolWrapper), if any.</summary>
        public object Handle { get; set; }
    }

    public sealed class DataCacheToolWrapper
    {
        public DataCacheToolWrapperSettings Settings { get; } = new DataCacheToolWrapperSettings();
    }

    public sealed class DataCacheToolWrapperSettings
    {
        private readonly RelatedToolsParams relatedToolsParams = new RelatedToolsParams();

        /// <summary>The hosted object's text (a pane's name).</summary>
        public string Text { get; set; }

        /// <summary>The hosted object's parameter lists by kind.</summary>
        public Dictionary<indexTeg, List<DrawingParameters>> Data { get; } = new Dictionary<indexTeg, List<DrawingParameters>>();

        public RelatedToolsParams GetRelatedToolsParams() => this.relatedToolsParams;
    }

    /// <summary>What a hosted drawing is related to (its Tag: e.g. a RelatedToolsIndexAttribute).</summary>
    public sealed class RelatedToolsParams
    {
        public object Tag { get; set; }
    }

    /// <summary>A drawing related to a pane: the index of the pane's entry in the wrapper's list.</summary>
    [AttributeUsage(AttributeTargets.All)]
    public sealed class RelatedToolsIndexAttribute : Attribute
    {
        public int? WindowIndex { get; set; }
    }

    public sealed class DrawingParameters
    {
        public Dictionary<DrawingParameterType, object> Parameters { get; } = new Dictionary<DrawingParameterType, object>();
    }

    /// <summary>The kinds of parameter lists a wrapper holds.</summary>
    public enum indexTeg
    {
        list,
    }

    public enum DrawingParameterType
    {
        Text,
    }
}
