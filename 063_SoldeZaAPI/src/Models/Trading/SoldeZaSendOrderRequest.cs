namespace SoldeZa.API.Models.Trading
{
    /// <summary>
    /// A new order (SendOrderAsync); its fields are those of <see cref="SoldeZaOrderRequest"/>.
    /// </summary>
    public class SoldeZaSendOrderRequest : SoldeZaOrderRequest
    {
    }
}
