namespace TradingPlatform.PresentationLayer.Plugins;

public partial class AlertData
{
    /// <summary>A copy with its own lists of columns, actions and filter groups (the items in them are shared).</summary>
    public object Clone()
    {
        var copy = (AlertData)this.MemberwiseClone();
        copy.Columns = this.Columns?.ToList();
        copy.Actions = this.Actions?.ToList();
        copy.Groups = this.Groups?.ToList();
        copy.TableDictionary = this.TableDictionary == null ? null : (System.Collections.Hashtable)this.TableDictionary.Clone();
        return copy;
    }
}
