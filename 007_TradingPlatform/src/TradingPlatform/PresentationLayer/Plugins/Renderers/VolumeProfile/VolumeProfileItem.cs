/*
 * Keeps a running volume total for one or two volume analysis fields. VolumeProfileItem adds the
 * value of its own field from each item it is given. VolumeProfilePairItem holds two such items,
 * passes each added item to both, and answers for whichever field matches. Asking either class for
 * a field it does not track throws ArgumentException.
 */
namespace TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile;

using TradingPlatform.BusinessLayer;

internal class VolumeProfileItem : VolumeProfileItemBase, IVolumeAnalysisItem
{
    private double volume;
    private readonly VolumeAnalysisField type;

    internal VolumeAnalysisField Type => type;
    
    public VolumeProfileItem(VolumeAnalysisField type)
    {
        this.type = type;
        // This starts the total at zero. Clear is also the only way to reset it once items have
        // been added.
        this.Clear();
    }

    public void Add(VolumeAnalysisItem item)
    {
        var value = item.GetValue(this.Type);
        this.volume += value;
    }

    public double GetValue(VolumeAnalysisField field)
    {
        if (field == this.Type)
            return this.volume;

        throw new System.ArgumentException(g.qf.납널());
    }

    public void Clear()
        => volume = default;
}

internal class VolumeProfilePairItem : VolumeProfileItemBase, IVolumeAnalysisItem
{
    private readonly VolumeProfileItem item1;
    private readonly VolumeProfileItem item2;

    public VolumeProfilePairItem(VolumeAnalysisField field1, VolumeAnalysisField field2)
    {
        this.item1 = new VolumeProfileItem(field1);
        this.item2 = new VolumeProfileItem(field2);
    }

    public void Add(VolumeAnalysisItem item)
    {
        item1.Add(item);
        item2.Add(item);
    }

    public double GetValue(VolumeAnalysisField field)
    {
        // If both fields are the same, item1 always answers; both hold the same total anyway.
        if (item1.Type == field)
            return item1.GetValue(field);

        if (item2.Type == field)
            return item2.GetValue(field);

        throw new System.ArgumentException(g.qf.납널());
    }

    public void Clear()
    {
        item1.Clear();
        item2.Clear();
    }
}
