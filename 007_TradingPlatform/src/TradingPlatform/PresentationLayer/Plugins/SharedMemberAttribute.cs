/*
 * Marks a member for SharedMembersContainer; a null Key makes the container use the member's own
 * name.
 */
using System;

namespace TradingPlatform.PresentationLayer.Plugins;

public class SharedMemberAttribute : Attribute
{
    public string Key { get; private set; }

    public SharedMemberAttribute()
    {
        this.Key = null;
    }

    public SharedMemberAttribute(string key) : this()
    {
        this.Key = key;
    }
}
