/*
 * Inherits every member of SoldeZaOrderRequest unchanged and is the request type ModifyOrderAsync
 * accepts.
 */
namespace SoldeZa.API.Models.Trading
{
    public class SoldeZaModifyOrderRequest : SoldeZaOrderRequest
    {
    }
}
