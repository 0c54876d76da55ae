using System;
using System.Collections.Generic;

namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// Serves as base interface of all plugin info descriptors.
    /// </summary>
    public interface IPluginInfoBase : IComparable<IPluginInfoBase>
    {
        /// <summary>
        /// Represents name of the plugin info.
        /// </summary>
        string Name { get; set; }

        /// <summary>
        /// Describes a group that contains plugin info.
        /// </summary>
        PluginGroup Group { get; set; }

        /// <summary>
        /// Represents a short name as an alternate display name of the plugin info. Example: Order Ticket (OT)
        /// </summary>
        string ShortName { get; set; }

        /// <summary>
        /// Represents a title of the plugin info.
        /// </summary>
        string Title { get; set; }

        /// <summary>
        /// Determines whether the plugin info is favorite.
        /// </summary>
        bool IsFavorite { get; set; }

        /// <summary>
        /// Represents index for sorting items in <see cref="PluginGroup"/>. Groups don't have a sort index since they are sorted in constant way.
        /// </summary>
        int SortIndex { get; set; }

        /// <summary>
        /// Title that is  a result of translation call.
        /// </summary>
        string LocalizedTitle { get; }

        /// <summary>
        /// This property is provide communicate between plugins item and plugin. For example: plugin can saved dates, double click states and for with').
        /// </summary>
        Dictionary<string, object> CustomProperties { get; set; }
    }
}
