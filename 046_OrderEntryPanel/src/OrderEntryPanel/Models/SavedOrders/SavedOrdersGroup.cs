/*
 * Describes a named group of saved orders with a short GUID identity, persisted as id, name and
 * name index. The name index shows as a suffix in ToString, which lets groups with the same name
 * be told apart on display.
 */
using System;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils.Extensions;

namespace OrderEntryPanel.Models.SavedOrders;

internal class SavedOrdersGroup : IUniqueID, ICustomizable
{
    public IList<SettingItem> Settings
    {
        get
        {
            return
            [
                new SettingItemString("id", UniqueId),
                new SettingItemString("name", Name),
                new SettingItemInteger("nameIndex", NameIndex)
            ];
        }
        set
        {
            UniqueId = value.GetValue<string>("id");
            Name = value.GetValue<string>("name");
            // All three keys are read without defaults, so the stored values replace the current
            // ones.
            NameIndex = value.GetValue<int>("nameIndex");
        }
    }

    public string UniqueId { get; private set; } = null!;

    public string Name { get; set; } = null!;

    public int NameIndex { get; set; }

    public SavedOrdersGroup()
    {
    }

    public SavedOrdersGroup(string name, int nameIndex = 0)
    {
        UniqueId = Guid.NewGuid().ToShortString();
        Name = name;
        NameIndex = nameIndex;
    }

    public override string ToString()
    {
        // Example: Name "Group" with NameIndex 2 displays as "Group (2)"; an index of 0 or below
        // shows only "Group".
        return NameIndex <= 0 ? Name : $"{Name} ({NameIndex})";
    }
}
