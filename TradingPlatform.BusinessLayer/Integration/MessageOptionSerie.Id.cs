namespace TradingPlatform.BusinessLayer.Integration;

public partial class MessageOptionSerie
{
    public MessageOptionSerie()
    { }

    /// <summary>A serie with the given id.</summary>
    public MessageOptionSerie(string id)
    {
        this.Id = id;
    }
}
