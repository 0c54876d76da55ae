/*
 * Stores a comment attached to an id. The id is fixed at construction, while Clear removes only
 * the comment.
 */
namespace TradingPlatform.PresentationLayer.Plugins.WatchlistPanel;

public class WatchlistTableItemAdditionalInfo
{
    private string id;
    private string comment;
    public string Id
    {
        get => id;
        private set => id = value;
    }

    public string Comment
    {
        get => comment;
        set => comment = value;
    }

    public WatchlistTableItemAdditionalInfo(string id, string comment)
    {
        this.Id = id;
        this.Comment = comment;
    }

    public void Clear()
    {
        Comment = null;
    }
}
